Imports MySql.Data.MySqlClient

Public Class Panelinicio
    Public usuario As String
    Public contraseña As String
    Public permisos As New ArrayList

    Private auth = New autenticarLDAP
    Private cnx As New Conexion
    Private lect As MySql.Data.MySqlClient.MySqlDataReader

    Private Sub Panelinicio_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AcceptButton = btn_autenticar
    End Sub

    Private Sub btn_autenticar_Click(sender As Object, e As EventArgs) Handles btn_autenticar.Click
        'SI LOS CAMPOS USUARIO O CONTRASEÑA ESTAN VACIOS, TE MUESTRA EL AVISO
        If email.Text <> Nothing And password.Text <> Nothing Then
            ' CICLO IF ANIDADO PARA LOGUEARSE TANTO COMO USUARIO METUDO EN EL DIRECTORIO ACTIVO COMO USUARIO EXTERNO O CREADO EN NUESTRA BBDD
            If RbSolvirel.Checked Then
                If Not (email.Text.Contains("@")) Then
                    email.Text = email.Text + "@solvirel-e.example"
                End If
                ' SI SE CUMPLE ESTO ATIENDE LA LLAMADA A LA FUNCION QUE VERIFICA SI EXISTE EL
                ' USUARIO EN EL DIRECTORIO ACTIVO, DE LO CONTRARIO PTE.... - MUESTRA EL AVISO
                If auth.autenticarUsuarioLDAP("LDAP://", "mail.solvirel-e.example", email.Text, password.Text) Then
                    Dim inicio As New Curso_Formacion
                    inicio._auth_id = auth.id_empleado_auth
                    recuperar_permisos()
                    inicio._permisos = permisos
                    inicio.Show()
                    ' OCULTAR PANEL DE INICIO
                    Me.Hide()
                Else
                    password.Text = ""
                    MsgBox("Error de autenticación, compruebe los datos.", MsgBoxStyle.Exclamation)
                End If
        ElseIf RbExterno.Checked Then
                If Not (cnx.isOpen) Then
                    cnx.abrirConexion()
                End If
                Dim id_usuario_externo As Integer = -1
                Dim query As String = "SELECT id_usuario FROM usuarios_sistema WHERE
                username = '" & MySqlHelper.EscapeString(email.Text) & "' AND password = AES_ENCRYPT(MD5('" & MySqlHelper.EscapeString(password.Text) & "'),'formacion')"
                ' VALIDAR SI CON ESOS PARÁMETROS EXISTEN DATOS COMO PARA DEJAR PASAR AL USUARIO, O DE LO CONTRARIO MUESTRA EL MISMO MENSAJE DE "ERROR DE AUTENTICACIÓN""
                lect = cnx.consulta(query)
                If Not lect.HasRows Then
                    id_usuario_externo = -1
                    lect.Close()
                    cnx.cerrarConexion()
                Else
                    While lect.Read
                        id_usuario_externo = IIf(IsDBNull(lect("id_usuario")), -1, lect("id_usuario"))
                    End While
                    lect.Close()
                    cnx.cerrarConexion()
                End If
                ' VALIDAR QUE SE ENCUENTRA USUARIO PARA ABRIR LA SESION DE ESE USUARIOS DE LO CONTRARIO COMO EN LOS OTROS CASOS MUESTRA EL MENSAJE
                If id_usuario_externo <> -1 Then
                    Dim inicio As New Curso_Formacion
                    inicio._auth_id = id_usuario_externo
                    recuperar_permisos()
                    inicio._permisos = permisos
                    inicio.Show()
                    ' OCULTAR PANEL DE INICIO
                    Me.Hide()
                Else
                    password.Text = ""
                    MsgBox("Error de autenticación, compruebe los datos.", MsgBoxStyle.Exclamation)
                End If
            End If

        Else
            password.Text = ""
            MsgBox("Error de autenticación, compruebe que todos los campos estan rellenos.", MsgBoxStyle.Exclamation)
        End If

        usuario = email.Text
        contraseña = password.Text
    End Sub
    Private Sub recuperar_permisos()
        Dim query = "SELECT p.slug 
         FROM(SELECT p.permission_id
              FROM permission_user AS p
              WHERE p.user_id = " & auth.id_empleado_auth & " UNION
              SELECT pr.permission_id
              FROM permission_role AS pr
              WHERE pr.role_id IN (SELECT role_id FROM role_user WHERE user_id = " & auth.id_empleado_auth & ")) AS s
              LEFT JOIN permissions AS p On p.id = s.permission_id
              GROUP BY s.permission_id"

        lect = cnx.consulta(query)
        While lect.Read
            permisos.Add(lect("slug"))
        End While
        lect.Close()
    End Sub
End Class
