Imports MySql.Data.MySqlClient
''' <summary>
''' After a successful call, validado and id_empleado_auth hold the bind outcome and the employee
''' code.
''' </summary>
Public Class autenticarLDAP
    Public id_empleado_auth As Integer
    Public validado As Boolean = False
    Private cnx As New Conexion
    Private lect As MySqlDataReader

    ''' <summary>
    ''' Builds a DN from the email's local part under the directory tree for its domain and binds
    ''' with the password. It then requires an active employee row for that email. Returns True only
    ''' when the bind succeeds and the flag is nonzero.
    ''' </summary>
    Public Function autenticarUsuarioLDAP(path As String, dominio As String, email As String, contrasena As String) As Boolean
        Dim username As String = Nothing

        ' An email without "@" makes index 1 out of range and throws here, before the Try.
        If email.Split("@")(1) = "solvirel-e.example" Then
            username = "uid=" & EscaparValorDN(email.Split("@")(0)) & ",ou=people,dc=solvirel-e,dc=example"
        ElseIf email.Split("@")(1) = "solvirel-pt.example" Then
            username = "uid=" & EscaparValorDN(email.Split("@")(0)) & ",ou=people,dc=solvirel-pt,dc=example"
        Else
            Return False
        End If

        Dim entrada As New DirectoryServices.DirectoryEntry("LDAP://" & dominio, username, contrasena, DirectoryServices.AuthenticationTypes.None)

        Try
            ' Reading NativeObject forces the bind, so wrong credentials throw here and the Catch
            ' returns False.
            Dim native As Object = entrada.NativeObject
            ' Stays True after a successful bind even when the active check below returns False.
            validado = True

            Dim is_activo As Integer = 0

            Dim query As String = "SELECT cod_empleado, IFNULL(is_activo_doraemon, 0) AS is_activo_doraemon FROM empleados WHERE email = '" & MySqlHelper.EscapeString(email) & "'"
            lect = cnx.consulta(query)

            ' With several rows the last one wins. With no rows is_activo stays 0 and the method
            ' returns False.
            While lect.Read()
                id_empleado_auth = Integer.Parse(lect.GetString("cod_empleado"))
                is_activo = Integer.Parse(lect.GetString("is_activo_doraemon"))
            End While

            lect.Close()
            cnx.cerrarConexion()
            If is_activo = 0 Then Return False
        Catch e As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Prefixes DN special characters with a backslash, as well as a leading space or "#" and a
    ''' trailing space, and writes NUL as \00. For example, "a,b" becomes "a\,b".
    ''' </summary>
    Private Shared Function EscaparValorDN(valor As String) As String
        Dim sb As New System.Text.StringBuilder()
        For i As Integer = 0 To valor.Length - 1
            Dim c As Char = valor(i)
            If c = "\"c OrElse c = ","c OrElse c = "+"c OrElse c = """"c OrElse c = "<"c OrElse c = ">"c OrElse c = ";"c OrElse c = "="c _
                OrElse (i = 0 AndAlso (c = " "c OrElse c = "#"c)) OrElse (i = valor.Length - 1 AndAlso c = " "c) Then
                sb.Append("\"c)
                sb.Append(c)
            ElseIf c = ChrW(0) Then
                sb.Append("\00")
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function
End Class
