''' <summary>
''' Runs modGWEUI.Main as a user would, on files written here, and reads what it prints and what
''' the domain folder and the log hold. The console is captured, so these tests stay in one class.
''' </summary>
Public Class GweuiTests
    Implements IDisposable

    Private ReadOnly Folder As String = IO.Directory.CreateTempSubdirectory("gweui").FullName
    Private ReadOnly DomainPath As String = IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "domain")).FullName
    Private ReadOnly ImportPath As String = IO.Path.Combine(Folder, "import.csv")

    Private Function Run(ParamArray Args() As String) As String
        Dim Output As New IO.StringWriter
        Dim Original As IO.TextWriter = Console.Out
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
        Return IO.File.ReadAllLines(UsersFile).Select(Function(Line) Line.Replace(vbTab, ",")).ToArray
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub ImportsEachRowIntoTheDomain()
        IO.File.WriteAllLines(ImportPath, {"jdoe,PO1,GWIA,Doe,John,Engineer,Research,555-0100,555-0101,,jdoe.x,example.com",
                                           "", "no comma here", "asmith,PO2,GW2,Smith"})

        Dim Output As String = Run("-d", DomainPath, "-f", ImportPath)

        Assert.Contains("Connected to GroupWise Domain: domain", Output)
        Assert.Contains("1 jdoe,PO1,GWIA,Doe,John,Engineer,Research,555-0100,555-0101,jdoe.x,example.com" & Environment.NewLine, Output)
        Assert.Contains("2 asmith,PO2,GW2,Smith,,,,,,," & Environment.NewLine, Output)
        Assert.Contains("Total Entries: 2 Errors: 0", Output)
        Assert.Equal({"jdoe,PO1,GWIA,Doe,John,Engineer,Research,555-0100,555-0101,jdoe.x,example.com,",
                      "asmith,PO2,GW2,Smith,,,,,,,,"}, DomainUsers())
    End Sub

End Class
