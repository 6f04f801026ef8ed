' Stand-in for GroupWise's administration object library (AdminTypeLibrary, ProgID
' "NovellGroupWareAdmin"), a host these machines lack. It holds only the members that
' src/modGWEUI.vb calls. A domain is a folder; committed users are lines of users.txt in it.
Namespace AdminTypeLibrary

    Public Enum VisibilityTypeConstants
        VIS_POST_OFFICE
        VIS_SYSTEM
        VIS_DOMAIN
        VIS_NONE
    End Enum

    Public Class System

        Public ReadOnly Property APIMajorVersion As Integer = 2
        Public Property ConnectedDomain As Domain
        Public Property Users As Users

        Public Sub Connect(ByVal DomainPath As String)
            If Not IO.Directory.Exists(DomainPath) Then Throw New IO.DirectoryNotFoundException("No domain at " & DomainPath)
            ConnectedDomain = New Domain With {.Name = New IO.DirectoryInfo(DomainPath).Name}
            Users = New Users With {.UsersFile = IO.Path.Combine(DomainPath, "users.txt")}
        End Sub

    End Class

    Public Class Domain
        Public Property Name As String
    End Class

    Public Class Users

        Friend UsersFile As String

        Public Function AddExternalUser(ByVal UserID As String, ByVal PostOffice As String, ByVal Gateway As String) As User
            If UserID = "" Then Throw New ArgumentException("User ID is empty")
            If IO.File.Exists(UsersFile) AndAlso IO.File.ReadLines(UsersFile).Any(Function(Line) String.Equals(Line.Split(vbTab)(0), UserID, StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException("User ID " & UserID & " already exists")
            End If
            Return New User With {.UsersFile = UsersFile, .UserID = UserID, .PostOffice = PostOffice, .Gateway = Gateway}
        End Function

    End Class

    Public Class User

        Friend UsersFile, UserID, PostOffice, Gateway, InternetDomain As String
        Public Surname, GivenName, Title, Department, PhoneNumber, FaxNumber, PrefEmailID As String
        Public Property Visibility As VisibilityTypeConstants?

        Public Sub SetInternetDomainName(ByVal Name As String, ByVal Flag As Boolean)
            InternetDomain = Name
        End Sub

        ''' <summary>Adds the user to the domain as one tab-separated line.</summary>
        Public Sub Commit()
            IO.File.AppendAllLines(UsersFile, {String.Join(vbTab, UserID, PostOffice, Gateway, Surname, GivenName, Title,
                Department, PhoneNumber, FaxNumber, PrefEmailID, InternetDomain, Visibility?.ToString())})
        End Sub

    End Class

End Namespace
