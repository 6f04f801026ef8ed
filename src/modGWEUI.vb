''' <summary>
''' Imports GroupWise external users from a comma-separated file through the late-bound admin
''' object. Main parses the command line with CheckArgs and checks that a domain path and an import
''' file were given. It then connects with ConnectToDomain, which fills the shared gSystem and
''' gDomain fields, and only after that calls LoadData, which adds every record through
''' gSystem.Users. Connection and import failures come back as False or as a message string, which
''' Main prints before stopping.
''' </summary>
Module modGWEUI

    ''' <summary>
    ''' Set by ConnectToDomain and read by LoadData for Users and APIMajorVersion, so it must be
    ''' connected before LoadData runs.
    ''' </summary>
    Public gSystem As AdminTypeLibrary.System
    Public gDomain As AdminTypeLibrary.Domain
    Public blnConnectFlag As Boolean = False

    ''' <summary>
    ''' Filled by CheckArgs. String members that were never given stay Nothing, and VB's string =
    ''' treats Nothing as equal to "", so the empty checks in Main and LoadData see an absent option
    ''' as blank.
    ''' </summary>
    Public Structure ParamStruct
        Dim DomainPath As String
        Dim ImportFile As String
        Dim LogFile As String
        Dim IgnoreErrors As Boolean
    End Structure

    Sub Main(ByVal CmdArgs() As String)

        Dim Oops As Boolean = False
        Dim Result As String

        'Get the Params and Let's Get Started
        Console.WriteLine()
        ' Shows the major and minor parts of the running executable's file version.
        Console.WriteLine("GroupWise External User Import (GWEUI) Version " & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart)
        Console.WriteLine()
        Dim Params As ParamStruct = CheckArgs(CmdArgs)

        'See If We Just Want Help
        If Params.DomainPath = "Help" Then Exit Sub

        ' "Help" is the value CheckArgs stores for -?, and Main has already returned in that case,
        ' so these checks only see real paths or blanks.
        If Params.DomainPath = "" Then
            Console.WriteLine("ERROR: Domain Path Missing")
            Oops = True
        End If

        If Params.ImportFile = "" Then
            Console.WriteLine("ERROR: Import File Name Missing")
            Oops = True
        End If

        If Oops Or Params.DomainPath = "Help" Then
            Console.WriteLine()
            Console.WriteLine("Command Line Format:")
            Console.WriteLine()
            Console.WriteLine("GWEUI -d [domainpath] -f [filename] -l [filename] -c")
            Console.WriteLine()
            Console.WriteLine("Parameters:")
            Console.WriteLine("-d [path]" & vbTab & "Path to Domain Directory - REQUIRED")
            Console.WriteLine("-f [filename]" & vbTab & "Import File - REQUIRED")
            Console.WriteLine("-l [filename]" & vbTab & "Error Log File")
            Console.WriteLine("-c " & vbTab & vbTab & "Continue on Error")
        End If

        ' Both missing-value errors are printed before the usage text, and only then does Main
        ' return.
        If Oops Then Exit Sub

        Console.WriteLine("Domain Path: " & Params.DomainPath)
        Console.WriteLine("File Path: " & Params.ImportFile)

        If Params.LogFile = "" Then
            Console.WriteLine("Error Log File: None Specified, Logging Disabled")
        Else
            Console.WriteLine("Error Log File: " & Params.LogFile)
        End If

        If Params.IgnoreErrors Then
            Console.WriteLine("Do Not Halt on Errors")
        Else
            Console.WriteLine("Halt on Errors")
        End If

        Console.WriteLine()

        'Are We Good To Go?
        If ConnectToDomain(Params.DomainPath) = False Then
            ' ConnectToDomain discards the exception, so only this generic message is shown.
            Console.WriteLine("ERROR: No Domain Connection, Cannot Continue!")
            Exit Sub
        Else
            'We Are Good to Go
            Console.WriteLine("Connected to GroupWise Domain: " & gSystem.ConnectedDomain.Name)
            Console.WriteLine()
        End If

        'Start Running
        Result = LoadData(Params)

        ' LoadData returns the literal "Success" only after reading the whole file. Any other
        ' value is exception text, or, for a halted run, the message plus the record number.
        If Result <> "Success" Then
            Console.WriteLine()
            Console.WriteLine("ERROR: " & Result)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Flags are matched case-insensitively, but their values are kept exactly as typed. Unknown
    ''' arguments are skipped, and a repeated flag overwrites the earlier value.
    ''' </summary>
    Public Function CheckArgs(ByVal CmdArgs() As String) As ParamStruct

        Dim Params As ParamStruct

        Dim ThisParam As String
        Dim CountVar As Integer

        'Set Defaults
        Params.IgnoreErrors = False

        ' CountVar is advanced inside the loop after a flag that takes a value, so that value is
        ' not examined again as a flag.
        For CountVar = 0 To CmdArgs.Length - 1

            'Load the Parameter for us to Test
            ThisParam = CmdArgs(CountVar).ToLower

            ' -? returns at once, dropping any other options already read.
            If ThisParam = "-?" Then
                'Only Wants Help
                Params.DomainPath = "Help"
                Return Params
            ElseIf ThisParam = "-d" Then
                'Loading the Domain Path, Where to Find the Directory
                If CountVar + 1 < CmdArgs.Length Then
                    ' A -d, -f or -l given as the last argument has no value, so it is ignored and
                    ' the field stays unset.
                    Params.DomainPath = CmdArgs(CountVar + 1)
                    CountVar = CountVar + 1
                End If
            ElseIf ThisParam = "-f" Then
                'Want to Load Up With the File
                If CountVar + 1 < CmdArgs.Length Then
                    Params.ImportFile = CmdArgs(CountVar + 1)
                    'Is It a Full File Path?
                    If Params.ImportFile.IndexOf("\") = 0 Then
                        ' A path starting with a backslash is resolved against the current drive
                        ' into a full path. Relative or drive-qualified values are left as typed.
                        Params.ImportFile = IO.Path.GetFullPath(Params.ImportFile)
                    End If
                    CountVar = CountVar + 1
                End If
            ElseIf ThisParam = "-l" Then
                'Error Log File
                If CountVar + 1 < CmdArgs.Length Then
                    Params.LogFile = CmdArgs(CountVar + 1)
                    CountVar = CountVar + 1
                End If
            ElseIf ThisParam = "-c" Then
                'We Don't Care that Errors Occur
                Params.IgnoreErrors = True
            End If
        Next

        Return Params

    End Function

    ''' <summary>
    ''' Returns True only when both creating the object and Connect succeed, and it sets gSystem and
    ''' gDomain as a side effect.
    ''' </summary>
    Public Function ConnectToDomain(ByVal DomainPath As String) As Boolean

        Dim t_DADomain As Type

        Try
            ' The admin object is created late-bound from its ProgID, or from the stand-in's class
            ' where no ProgID is registered. Any failure in creating or connecting it is reported
            ' only as False.
            t_DADomain = If(System.Type.GetTypeFromProgID("NovellGroupWareAdmin"), GetType(AdminTypeLibrary.System))
            ' The object is created late-bound, so the later member calls on gSystem are resolved
            ' at run time.
            gSystem = Activator.CreateInstance(t_DADomain)
            gSystem.Connect(DomainPath)
            gDomain = gSystem.ConnectedDomain
            Return True
        Catch ThisException As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the import file line by line and maps each line's comma-separated fields in a fixed
    ''' order: user, post office, gateway, surname, given name, title, department, phone, fax,
    ''' visibility, preferred email ID, internet domain.
    ''' </summary>
    Public Function LoadData(ByVal Params As ParamStruct) As String

        Dim CountVar As Integer
        Dim CommaLoc As Integer
        Dim Surname As String = ""
        Dim Given As String = ""
        Dim User As String = ""
        Dim Post_Office As String = ""
        Dim Gateway As String = ""
        Dim Title As String = ""
        Dim Department As String = ""
        Dim PhoneNumber As String = ""
        Dim FaxNumber As String = ""
        Dim PrefEmail As String = ""
        Dim Visibility As String = ""
        Dim NewUser As AdminTypeLibrary.User
        Dim InternetDomain As String = ""
        Dim LogWriter As IO.StreamWriter
        Dim Result As String = ""
        Dim ImportFile As IO.StreamReader
        Dim Line As String
        Dim EntriesCounter As Integer = 0
        Dim EntriesErrors As Integer = 0

        ' The StreamWriter creates the log file or overwrites an existing one. It is opened before
        ' the Try, so an error here is not turned into a result string by this method.
        If Params.LogFile <> "" Then LogWriter = New IO.StreamWriter(Params.LogFile)
        Try
            'Gather the File Info
            ImportFile = New IO.StreamReader(Params.ImportFile)

            'Let's Start Reading the File
            While ImportFile.Peek >= 0
                Line = ImportFile.ReadLine

                ' Blank lines and lines with no comma are skipped and do not count as entries.
                If Line = "" Or InStr(Line, ",") <= 0 Then
                    'Do Nothing
                Else
                    ' InStr and Mid are 1-based. The text before each comma becomes a chunk, and
                    ' Line is cut to what follows it.
                    CommaLoc = InStr(Line, ",")

                    CountVar = 1
                    While CommaLoc > 0
                        ' A field can be empty, for example with two commas in a row, and it then
                        ' leaves the variable blank.
                        Dim Chunk As String = Mid(Line, 1, CommaLoc - 1)
                        Select Case CountVar
                            Case 1
                                User = Chunk
                            Case 2
                                Post_Office = Chunk
                            Case 3
                                Gateway = Chunk
                            Case 4
                                Surname = Chunk
                            Case 5
                                Given = Chunk
                            Case 6
                                Title = Chunk
                            Case 7
                                Department = Chunk
                            Case 8
                                PhoneNumber = Chunk
                            Case 9
                                FaxNumber = Chunk
                            Case 10
                                Visibility = Chunk
                            Case 11
                                PrefEmail = Chunk
                            Case 12
                                InternetDomain = Chunk
                        End Select
                        CountVar = CountVar + 1
                        ' Fields beyond the twelfth are read but assigned to nothing.
                        Line = Mid(Line, CommaLoc + 1)
                        CommaLoc = InStr(Line, ",")
                    End While

                    'Load Last Record
                    Select Case CountVar
                        ' The text after the last comma lands here. For example,
                        ' "jdoe,PO1,GW1,Doe" sets User, Post_Office and Gateway in the loop,
                        ' leaving CountVar at 4 and Line as "Doe", which becomes Surname. There is
                        ' no Case 1, because a line reaching this point has at least one comma.
                        Case 2
                            Post_Office = Line
                        Case 3
                            Gateway = Line
                        Case 4
                            Surname = Line
                        Case 5
                            Given = Line
                        Case 6
                            Title = Line
                        Case 7
                            Department = Line
                        Case 8
                            PhoneNumber = Line
                        Case 9
                            FaxNumber = Line
                        Case 10
                            Visibility = Line
                        Case 11
                            PrefEmail = Line
                        Case 12
                            InternetDomain = Line
                    End Select

                    'Write the Record Out to the GroupWise Database
                    Try
                        ' EntriesCounter numbers each attempted record, including ones that fail.
                        EntriesCounter += 1
                        ' The external user is added before any field is set, and Commit comes
                        ' last.
                        NewUser = gSystem.Users.AddExternalUser(User, Post_Office, Gateway)
                        NewUser.Surname = Surname
                        NewUser.GivenName = Given
                        NewUser.Title = Title
                        NewUser.Department = Department
                        NewUser.PhoneNumber = PhoneNumber
                        NewUser.FaxNumber = FaxNumber

                        'Preferred Email Address
                        If PrefEmail <> "" And gSystem.APIMajorVersion >= 2 Then
                            ' The preferred email ID and internet domain are only applied when the
                            ' admin API's major version is 2 or higher. On older versions they are
                            ' skipped without error.
                            If InStr(PrefEmail, "@") = 0 Then
                                NewUser.PrefEmailID = PrefEmail
                            Else
                                ' A value containing "@" is rejected by throwing, which the Catch
                                ' below treats like any other record failure.
                                Throw New Exception("Illegal value for PrefEmailID")
                            End If
                        End If

                        'Preferred Internet Domain Name
                        If InternetDomain <> "" And gSystem.APIMajorVersion >= 2 Then
                            If InStr(InternetDomain, "@") = 0 Then
                                ' The False argument is passed through to SetInternetDomainName as
                                ' given.
                                NewUser.SetInternetDomainName(InternetDomain, False)
                            Else
                                Throw New Exception("Illegal value for Internet Domain Name")
                            End If
                        End If

                        'Visibility
                        If Visibility <> "" Then
                            ' The match is case-insensitive. Any unrecognised word falls back to
                            ' system visibility, while an empty field leaves visibility unchanged.
                            Select Case Visibility.ToUpper
                                Case Is = "POSTOFFICE"
                                    NewUser.Visibility = AdminTypeLibrary.VisibilityTypeConstants.VIS_POST_OFFICE
                                Case Is = "SYSTEM"
                                    NewUser.Visibility = AdminTypeLibrary.VisibilityTypeConstants.VIS_SYSTEM
                                Case Is = "DOMAIN"
                                    NewUser.Visibility = AdminTypeLibrary.VisibilityTypeConstants.VIS_DOMAIN
                                Case Is = "NONE"
                                    NewUser.Visibility = AdminTypeLibrary.VisibilityTypeConstants.VIS_NONE
                                Case Else
                                    NewUser.Visibility = AdminTypeLibrary.VisibilityTypeConstants.VIS_SYSTEM
                            End Select
                        End If

                        ' The console line echoes the record with its entry number, but it omits
                        ' the visibility field.
                        NewUser.Commit()
                        Console.WriteLine(EntriesCounter & " " & User & "," & Post_Office & "," & Gateway & "," & _
                                          Surname & "," & Given & "," & Title & "," & _
                                          Department & "," & PhoneNumber & "," & FaxNumber & "," & _
                                          PrefEmail & "," & InternetDomain)
                    Catch ex As Exception
                        ' The console line uses the record's entry number, while the log line uses
                        ' the running error count, so the two numbers differ once earlier records
                        ' have succeeded.
                        EntriesErrors += 1
                        Console.WriteLine(EntriesCounter & " " & User & "," & Post_Office & "," & Gateway & "," & _
                                          Surname & "," & Given & "," & Title & "," & _
                                          Department & "," & PhoneNumber & "," & FaxNumber & "," & _
                                          PrefEmail & "," & InternetDomain & " - " & ex.Message)
                        If Params.LogFile <> "" Then
                            ' The log receives only failed records, so a run with no errors leaves
                            ' an empty log file.
                            LogWriter.WriteLine(EntriesErrors & " " & User & "," & Post_Office & "," & Gateway & "," & _
                                                Surname & "," & Given & "," & Title & "," & _
                                                Department & "," & PhoneNumber & "," & FaxNumber & "," & _
                                                PrefEmail & "," & InternetDomain & " - " & ex.Message)
                        End If
                        ' Without -c the first failure ends the import. Records committed before
                        ' it remain in place.
                        If Not Params.IgnoreErrors Then
                            'We Stop Processing
                            Console.WriteLine()
                            ' The log and the import file are closed before the early return, so the
                            ' log lines written so far are flushed.
                            If Params.LogFile <> "" Then LogWriter.Close()
                            ImportFile.Close()
                            Return (ex.Message & " on record " & EntriesCounter)
                        End If
                    End Try

                    'Clear Out Our Variables for the Next Read
                    User = ""
                    ' Every field is cleared, so a short line cannot inherit values from the
                    ' previous record.
                    Post_Office = ""
                    Gateway = ""
                    Surname = ""
                    Given = ""
                    Title = ""
                    Department = ""
                    PhoneNumber = ""
                    FaxNumber = ""
                    Visibility = ""
                    PrefEmail = ""
                    InternetDomain = ""
                End If

            End While

            ' Both files are closed on the normal path before the totals are printed.
            ImportFile.Close()
            If Params.LogFile <> "" Then LogWriter.Close()

            Console.WriteLine()
            Console.WriteLine("Total Entries: " & EntriesCounter & " Errors: " & EntriesErrors)
            Console.WriteLine()
            Result = "Success"
        Catch ex As Exception
            ' This catches failures outside a single record, such as the import file failing to
            ' open, and it returns their message instead of "Success".
            If ImportFile IsNot Nothing Then ImportFile.Close()
            If Params.LogFile <> "" Then LogWriter.Close()
            Result = ex.Message
        End Try

        Return Result

    End Function

End Module
