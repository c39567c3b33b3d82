''' <summary>
''' Checks that Funciones.EnvioMail sends one mail from the logged-in employee's address. The test
''' logs in first so that the login window holds that address and password, then writes the
''' attachments into the remote folder and compares the mail folder before and after. It checks the
''' envelope, subject, HTML body, attachment names and Base64 contents, and that the local folder is
''' empty afterwards. It then checks that a wrong password gives one error dialog and sends no mail.
''' </summary>
Public Class CorreoTests
    <Fact>
    Public Sub EnvioMail_BajaLosAdjuntosYEnviaDesdeElUsuario()
        Sql("REPLACE INTO empleados VALUES (1001, 'pepe@solvirel-e.example', 1, '12345678', '12345678Z', 'Pepe Pérez')")
        Assert.Empty(Entrar("pepe", "pepe123"))
        VentanaAbierta().Close()
        File.WriteAllText(Remota & "801.pdf", "primer adjunto")
        File.WriteAllText(Remota & "802.pdf", "segundo adjunto")
        Dim buzon = Path.Combine(Servidores, "mails")
        Dim antes = Directory.GetFiles(buzon)
        Dim adjuntos As New ArrayList From {Remota & "801.pdf", Remota & "802.pdf"}
        ' Keys are the attachment file names without ".pdf"; the attachments go out under the
        ' mapped names, as the filename checks below show.
        Dim nombres As New Hashtable From {{"801", "Certificado Uno.pdf"}, {"802", "Certificado Dos.pdf"}}
        Dim textos = Responder(Sub() Call New Funciones(adjuntos, nombres, 0).EnvioMail("ana@cliente.example;luis@cliente.example;", "Certificados", "<p>Hola</p>"))
        Assert.Equal({"Su mensaje de correo ha sido enviado."}, textos)
        Dim correo = File.ReadAllText(Directory.GetFiles(buzon).Except(antes).Single())
        ' The trailing ";" in the recipient list yields no empty recipient, and the two addresses
        ' appear in one header, separated by a comma.
        For Each parte In {"X-Envelope-From: pepe@solvirel-e.example", "X-Envelope-To: ana@cliente.example, luis@cliente.example", "Subject: Certificados",
                           "text/html", "<p>Hola</p>", "filename=""Certificado Uno.pdf""", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("primer adjunto")),
                           "filename=""Certificado Dos.pdf""", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("segundo adjunto"))}
            Assert.Contains(parte, correo)
        Next
        Assert.Empty(Directory.GetFiles(ConfigurationManager.AppSettings("carpeta_local")))

        ' The sender's password is read from the login window's contraseña field, so changing it
        ' here makes the next send fail.
        Cursos_Formacion.My.MyProject.Forms.Panelinicio.contraseña = "mala"
        textos = Responder(Sub() Call New Funciones(adjuntos, nombres, 0).EnvioMail("ana@cliente.example", "Otro", "<p>No</p>"))
        Assert.StartsWith("Error: ", Assert.Single(textos))
        Assert.Equal(antes.Length + 1, Directory.GetFiles(buzon).Length)
    End Sub
End Class
