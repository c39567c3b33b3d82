''' <summary>
''' Covers the login window: the start of the program, employee login through the directory,
''' external login against usuarios_sistema, and the empty-field warning. The constructor drops the
''' default login window and reseeds two employees, an external user and permissions. Employee 1001
''' gets one permission directly and one through role 5, so a successful login shows both.
''' </summary>
Public Class InicioTests
    Public Sub New()
        ' Setting the default instance to Nothing makes the next access create a new login window.
        Cursos_Formacion.My.MyProject.Forms.Panelinicio = Nothing ' each test starts from a new login window
        ' The external user's password is stored encrypted with AES_ENCRYPT over its MD5, as the
        ' login compares it.
        Sql("REPLACE INTO empleados VALUES (1001, 'pepe@solvirel-e.example', 1, '12345678', '12345678Z', 'Pepe Pérez'), (1002, 'ana@solvirel-pt.example', 1, '87654321', '87654321X', 'Ana Sousa');
             DELETE FROM usuarios_sistema WHERE username = 'externo';
             INSERT INTO usuarios_sistema (username, password) VALUES ('externo', AES_ENCRYPT(MD5('externo123'), 'formacion'));
             REPLACE INTO permissions VALUES (1, 'cursos.subir'), (2, 'cursos.ver');
             DELETE FROM permission_user; DELETE FROM permission_role; DELETE FROM role_user;
             INSERT INTO permission_user VALUES (1, 1001); INSERT INTO permission_role VALUES (2, 5); INSERT INTO role_user VALUES (5, 1001);")
    End Sub

    <Fact>
    Public Sub Inicio_AbreLaVentanaDeLogin()
        Dim vista As Form = Nothing
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               Dim visibles = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToList()
                               ' Closing every visible form ends the message loop, so Main returns
                               ' and the assertion runs.
                               If visibles.Any() Then t.Stop() : vista = visibles.Last() : visibles.ForEach(Sub(f) f.Close())
                           End Sub
        t.Start()
        Cursos_Formacion.My.MyApplication.Main({})
        Assert.IsType(Of Panelinicio)(vista)
    End Sub

    <Fact>
    Public Sub Empleado_ContrasenaMalaAvisa_LaBuenaAbreCursoConSusPermisos()
        Assert.Equal({"Error de autenticación, compruebe los datos."}, Entrar("pepe", "mala"))
        ' A failed login clears the password field.
        Assert.Equal("", Cursos_Formacion.My.MyProject.Forms.Panelinicio.password.Text)
        Assert.Empty(Entrar("pepe", "pepe123"))
        Dim curso = VentanaAbierta()
        Assert.Equal("1001", curso._auth_id)
        ' The permissions are the union of the direct grant and the role grant.
        Assert.Equal({"cursos.subir", "cursos.ver"}, curso._permisos.Cast(Of String).OrderBy(Function(s) s))
        ' A bare user name is completed into the full address kept in usuario.
        Assert.Equal("pepe@solvirel-e.example", Cursos_Formacion.My.MyProject.Forms.Panelinicio.usuario)
        curso.Close()
        ' A full address from another domain is accepted as typed.
        Assert.Empty(Entrar("ana@solvirel-pt.example", "ana123"))
        Assert.Equal("1002", VentanaAbierta()._auth_id)
        VentanaAbierta().Close()
    End Sub

    <Fact>
    Public Sub Directorio_RechazaContrasenaMalaOtroDominioYEmpleadoInactivo()
        Assert.False(New autenticarLDAP().autenticarUsuarioLDAP("LDAP://", "mail.solvirel-e.example", "ana@solvirel-pt.example", "pepe123"))
        Assert.False(New autenticarLDAP().autenticarUsuarioLDAP("LDAP://", "mail.solvirel-e.example", "pepe@otro.example", "pepe123"))
        Assert.Equal({"Error de autenticación, compruebe los datos."}, Entrar("pepe@otro.example", "pepe123"))
        ' An inactive employee is refused even when the directory accepts the password.
        Sql("UPDATE empleados SET is_activo_doraemon = 0 WHERE cod_empleado = 1001")
        Assert.Equal({"Error de autenticación, compruebe los datos."}, Entrar("pepe", "pepe123"))
    End Sub

    <Fact>
    Public Sub Externo_EntraConSuClaveYNoConOtra()
        Assert.Equal({"Error de autenticación, compruebe los datos."}, Entrar("externo", "mala", True))
        Assert.Empty(Entrar("externo", "externo123", True))
        ' An external login uses the user's id_usuario as _auth_id.
        Assert.Equal(CStr(Sql("SELECT id_usuario FROM usuarios_sistema WHERE username = 'externo'")), VentanaAbierta()._auth_id)
        VentanaAbierta().Close()
    End Sub

    <Fact>
    Public Sub CamposVacios_Avisa()
        Assert.Equal({"Error de autenticación, compruebe que todos los campos estan rellenos."}, Entrar("pepe", ""))
        Assert.Equal({"Error de autenticación, compruebe que todos los campos estan rellenos."}, Entrar("", "pepe123"))
    End Sub
End Class
