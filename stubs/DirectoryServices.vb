' Stand-in for the members of System.DirectoryServices that autenticarLDAP calls: Mono's
' DirectoryEntry.NativeObject throws whatever the password. This one binds for real through the
' LDAP client that Mono ships (Novell.Directory.Ldap); a refused bind throws.
Imports Novell.Directory.Ldap

Namespace Global.System.DirectoryServices
    Public Enum AuthenticationTypes
        None = 0
    End Enum

    Public Class DirectoryEntry
        Private path, username, password As String

        Public Sub New(path As String, username As String, password As String, authenticationType As AuthenticationTypes)
            Me.path = path
            Me.username = username
            Me.password = password
        End Sub

        Public ReadOnly Property NativeObject As Object
            Get
                Dim conexion As New LdapConnection()
                conexion.Connect(path.Replace("LDAP://", ""), 389)
                conexion.Bind(username, password)
                conexion.Disconnect()
                Return Me
            End Get
        End Property
    End Class
End Namespace
