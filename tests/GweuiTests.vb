''' <summary>
''' Runs modGWEUI.Main as a user would, on files written here, and reads what it prints and what
''' the domain folder and the log hold. The console is captured, so these tests stay in one class.
''' </summary>
Public Class GweuiTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty temporary
    ''' folder, which Dispose removes.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Directory.CreateTempSubdirectory("gweui").FullName
    ''' <summary>
    ''' The stub reports the domain folder's own name as the connected domain, hence the expected
    ''' text "Connected to GroupWise Domain: domain".
    ''' </summary>
    Private ReadOnly DomainPath As String = IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "domain")).FullName
    Private ReadOnly ImportPath As String = IO.Path.Combine(Folder, "import.csv")

    Private Function Run(ParamArray Args() As String) As String
        Dim Output As New IO.StringWriter
        Dim Original As IO.TextWriter = Console.Out
        ' Console.Out is shared by the whole process; the Finally restores it even when Main
        ' throws, so later output does not go into this test's writer.
        Console.SetOut(Output)
        Try
            modGWEUI.Main(Args)
        Finally
            Console.SetOut(Original)
        End Try
        Return Output.ToString
    End Function

    ''' <summary>The users the domain holds, their fields joined by commas.</summary>
    Private Function DomainUsers() As String()
        Dim UsersFile As String = IO.Path.Combine(DomainPath, "users.txt")
        If Not IO.File.Exists(UsersFile) Then Return {}
        ' The stub stores twelve tab-separated fields per user, ending with PrefEmailID, Internet
        ' domain and visibility. A user with only the first three set reads back as
        ' "jdoe,PO1,GWIA" followed by nine empty fields.
        Return IO.File.ReadAllLines(UsersFile).Select(Function(Line) Line.Replace(vbTab, ",")).ToArray
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub ImportsEachRowIntoTheDomain()
        ' Input column ten is visibility, eleven is PrefEmailID and twelve is the Internet domain.
        ' The blank line and the line without a comma are not counted as records, so asmith is
        ' record 2.
        IO.File.WriteAllLines(ImportPath, {"jdoe,PO1,GWIA,Doe,John,Engineer,Research,555-0100,555-0101,,jdoe.x,example.com",
                                           "", "no comma here", "asmith,PO2,GW2,Smith"})

        Dim Output As String = Run("-d", DomainPath, "-f", ImportPath)

        Assert.Contains("Connected to GroupWise Domain: domain", Output)
        ' The echoed row leaves out visibility and pads short rows to eleven fields, as the asmith
        ' line shows with seven empty fields after Smith.
        Assert.Contains("1 jdoe,PO1,GWIA,Doe,John,Engineer,Research,555-0100,555-0101,jdoe.x,example.com" & Environment.NewLine, Output)
        Assert.Contains("2 asmith,PO2,GW2,Smith,,,,,,," & Environment.NewLine, Output)
        Assert.Contains("Total Entries: 2 Errors: 0", Output)
        Assert.Equal({"jdoe,PO1,GWIA,Doe,John,Engineer,Research,555-0100,555-0101,jdoe.x,example.com,",
                      "asmith,PO2,GW2,Smith,,,,,,,,"}, DomainUsers())

        ' An import path that starts with a backslash is opened as it stands, not appended to the current directory.
        Dim BackslashPath As String = IO.Path.Combine(Folder, "\backslash.csv")
        IO.File.WriteAllLines(BackslashPath, {"bjones,PO3,GW3"})
        Dim StartDirectory As String = Environment.CurrentDirectory
        ' The current directory is process-wide state, so the Finally puts it back before the
        ' assertion runs.
        Environment.CurrentDirectory = Folder
        Try
            Output = Run("-d", DomainPath, "-f", "\backslash.csv")
        Finally
            Environment.CurrentDirectory = StartDirectory
        End Try
        Assert.Contains("1 bjones,PO3,GW3,,,,,,,,", Output)
    End Sub

    <Fact>
    Public Sub HelpPrintsOnlyTheBanner()
        ' With -? only the banner is printed, and neither the usage nor the settings follow, even
        ' though -d is valid.
        Dim Output As String = Run("-?", "-d", DomainPath)

        Assert.Matches("GroupWise External User Import \(GWEUI\) Version \d+\.\d+" & Environment.NewLine, Output)
        Assert.DoesNotContain("Command Line Format:", Output)
        Assert.DoesNotContain("Domain Path", Output)
    End Sub

    <Fact>
    Public Sub MissingSwitchesPrintTheirErrorsAndTheUsage()
        Dim Output As String = Run()
        Assert.Contains("ERROR: Domain Path Missing", Output)
        Assert.Contains("ERROR: Import File Name Missing", Output)
        Assert.Contains("Command Line Format:", Output)

        ' Switch letters match regardless of case, so -D is taken as the domain path and only the
        ' import file is reported missing.
        Output = Run("-D", DomainPath)
        Assert.DoesNotContain("ERROR: Domain Path Missing", Output)
        Assert.Contains("ERROR: Import File Name Missing", Output)
        Assert.Contains("Command Line Format:", Output)
    End Sub

    <Fact>
    Public Sub MissingDomainFolderGivesNoConnection()
        IO.File.WriteAllLines(ImportPath, {"jdoe,PO1,GWIA"})
        Dim MissingDomain As String = IO.Path.Combine(Folder, "missing")

        Dim Output As String = Run("-d", MissingDomain, "-f", ImportPath)

        ' The settings are echoed before connecting; without -l logging is disabled, and without
        ' -c the run halts on errors.
        Assert.Contains("Domain Path: " & MissingDomain & Environment.NewLine & "File Path: " & ImportPath & Environment.NewLine &
                        "Error Log File: None Specified, Logging Disabled" & Environment.NewLine & "Halt on Errors", Output)
        ' The stub's Connect throws for a folder that does not exist; no totals follow, and the
        ' domain folder is not created.
        Assert.Contains("ERROR: No Domain Connection, Cannot Continue!", Output)
        Assert.DoesNotContain("Total Entries", Output)
        Assert.False(IO.Directory.Exists(MissingDomain))
    End Sub

    <Fact>
    Public Sub HaltsAtTheFirstFailedRow()
        ' Row 2's PrefEmailID is rejected. Because the run halts, row 3 is never tried and only
        ' jdoe reaches the domain.
        IO.File.WriteAllLines(ImportPath, {"jdoe,PO1,GWIA", "asmith,PO1,GWIA,,,,,,,,anne@example.com", "bjones,PO1,GWIA"})

        Dim Output As String = Run("-d", DomainPath, "-f", ImportPath)

        Assert.Contains("2 asmith,PO1,GWIA,,,,,,,anne@example.com, - Illegal value for PrefEmailID", Output)
        Assert.EndsWith("ERROR: Illegal value for PrefEmailID on record 2" & Environment.NewLine, Output)
        Assert.Equal({"jdoe,PO1,GWIA,,,,,,,,,"}, DomainUsers())
    End Sub

    <Fact>
    Public Sub ContinuesPastFailedRowsAndLogsThem()
        Dim LogPath As String = IO.Path.Combine(Folder, "errors.log")
        ' Row 2 puts a mail address in the Internet domain column. Row 4 repeats jdoe, which the
        ' stub rejects because row 1 was already appended to users.txt. Rows 3 and 5 still go in.
        IO.File.WriteAllLines(ImportPath, {"jdoe,PO1,GWIA", "asmith,PO1,GWIA,,,,,,,,,mail@example.com", "bjones,PO1,GWIA",
                                           "jdoe,PO2,GWIA", "ckent,PO2,GWIA"})

        Dim Output As String = Run("-d", DomainPath, "-f", ImportPath, "-c", "-l", LogPath)

        Assert.Contains("Do Not Halt on Errors", Output)
        ' Total Entries counts failed rows too: five rows, two of them errors.
        Assert.Contains("Total Entries: 5 Errors: 2", Output)
        Assert.Equal({"jdoe,PO1,GWIA,,,,,,,,,", "bjones,PO1,GWIA,,,,,,,,,", "ckent,PO2,GWIA,,,,,,,,,"}, DomainUsers())
        Dim LogLines As String() = IO.File.ReadAllLines(LogPath)
        Assert.Equal(2, LogLines.Length)
        ' Log lines are numbered by error count, not by record: asmith is record 2 but log entry
        ' 1.
        Assert.Equal("1 asmith,PO1,GWIA,,,,,,,,mail@example.com - Illegal value for Internet Domain Name", LogLines(0))
        ' Only the prefix is checked, because the duplicate's message comes from the stub's
        ' exception.
        Assert.StartsWith("2 jdoe,PO2,GWIA,,,,,,,, - ", LogLines(1))
    End Sub

    <Fact>
    Public Sub VisibilityWordsSetTheMatchingVisibility()
        ' Visibility words match without regard to case; a word that matches none of them, such as
        ' everyone, gives VIS_SYSTEM.
        IO.File.WriteAllLines(ImportPath, {"u1,PO1,GW,,,,,,,POSTOFFICE", "u2,PO1,GW,,,,,,,domain", "u3,PO1,GW,,,,,,,NONE",
                                           "u4,PO1,GW,,,,,,,everyone"})

        Run("-d", DomainPath, "-f", ImportPath)

        Assert.Equal({"u1,PO1,GW,,,,,,,,,VIS_POST_OFFICE", "u2,PO1,GW,,,,,,,,,VIS_DOMAIN", "u3,PO1,GW,,,,,,,,,VIS_NONE",
                      "u4,PO1,GW,,,,,,,,,VIS_SYSTEM"}, DomainUsers())
    End Sub

    <Fact>
    Public Sub UnreadableImportFileEndsInItsError()
        Dim MissingFile As String = IO.Path.Combine(Folder, "missing.csv")

        Dim Output As String = Run("-d", DomainPath, "-f", MissingFile)

        ' The expected text is taken from the same failed open, so the assertion does not depend
        ' on how the runtime words the missing-file error.
        Dim ReadError As Exception = Record.Exception(Sub() IO.File.OpenRead(MissingFile))
        Assert.EndsWith("ERROR: " & ReadError.Message & Environment.NewLine, Output)
        Assert.DoesNotContain("Total Entries", Output)
        ' No users.txt is ever created, so DomainUsers returns an empty array.
        Assert.Empty(DomainUsers())
    End Sub

End Class
