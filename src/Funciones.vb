Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports MySql.Data.MySqlClient
Imports Renci.SshNet

''' <summary>
''' Holds the remote attachment paths and a lookup from each file's base name to a local file name,
''' and uses them to send one HTML mail with those files attached.
''' </summary>
Public Class Funciones
    Private img As Integer
    Private cnx As New Conexion
    Private lect As MySqlDataReader
    Private adjuntos As ArrayList
    Private rel_nombres As Hashtable

    Public Sub New(adjuntos As ArrayList, rel_nombres As Hashtable, img As Integer)
        Me.adjuntos = adjuntos
        Me.rel_nombres = rel_nombres
        Me.img = img
    End Sub

    ''' <summary>
    ''' Splits cD on semicolons into recipients and uses ast as the subject and cp as the HTML body.
    ''' It downloads each path in adjuntos over SFTP into the configured local folder and attaches
    ''' the files that arrived. It then sends through SMTP on port 587 with TLS and finally deletes
    ''' every file in that folder. No value is returned.
    ''' </summary>
    Public Function EnvioMail(cD As String, ast As String, cp As String)
        Dim mail_sender As String = Panelinicio.usuario
        ' A user name without "@" gets the domain appended so the sender is a full address, e.g.
        ' "ana" becomes "ana@solvirel-e.example".
        If mail_sender.Contains("@") Then
            mail_sender = Panelinicio.usuario
        Else
            mail_sender = Panelinicio.usuario & "@solvirel-e.example"
        End If

        Dim mail_user As String = Panelinicio.usuario
        Dim mail_password As String = Panelinicio.contraseña

        Dim vista As AlternateView = AlternateView.CreateAlternateViewFromString(cp, Nothing, "text/html")
        Dim msg As New MailMessage
        Dim smtp As New SmtpClient

        msg.From = New MailAddress(mail_sender, mail_user, System.Text.Encoding.UTF8)
        Dim cD_oculto As String = "copia.oculta@solvirel-e.example"
        ' RemoveEmptyEntries drops the empty pieces left by doubled or trailing semicolons, so
        ' "a@x;;b@x;" yields two recipients.
        Dim emails As Array = cD.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)

        For Each em As String In emails
            msg.To.Add(em)
        Next

        Dim att As ArrayList
        msg.SubjectEncoding = System.Text.Encoding.UTF8
        msg.Subject = ast
        msg.Body = cp

        ' Host and credentials come from app settings and the port is fixed at 222. If Connect
        ' throws, the exception leaves the method and no mail is sent.
        Dim sf As New SftpClient(ConfigurationManager.AppSettings("sftp_host"), 222, ConfigurationManager.AppSettings("sftp_usuario"), ConfigurationManager.AppSettings("sftp_password"))
        sf.Connect()

        att = New ArrayList

        ' The folder must exist before any download is written into it.
        crear_directorio()

        For Each adjunto As String In adjuntos


            ' Takes the text before the first dot, then its last "/" segment, as the lookup key.
            ' For example, "/out/docs/fact123.pdf" becomes "/out/docs/fact123" and then "fact123".
            Dim s_carp As String = (adjunto.Split(".")(0).Split("/")(adjunto.Split(".")(0).Split("/").Count - 1))

            Try
                ' The folder setting and the mapped name are joined with no separator in between,
                ' so the setting has to end with one.
                Dim fn As String = ConfigurationManager.AppSettings("carpeta_local") & rel_nombres.Item(s_carp)
                Using Stream As Stream = System.IO.File.OpenWrite(fn)
                    sf.DownloadFile(adjunto, Stream)
                    Stream.Close()
                    Stream.Dispose()
                End Using
                ' Only files that downloaded without an exception are attached. A failing file is
                ' shown in a message box and skipped, and the mail still goes out without it.
                att.Add(fn)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Next
        sf.Dispose()

        msg.AlternateViews.Add(vista)
        msg.BodyEncoding = System.Text.Encoding.UTF8
        msg.IsBodyHtml = True
        msg.Priority = MailPriority.Normal

        ' Logs in with the full sender address built above, not the raw user name.
        smtp.Credentials = New System.Net.NetworkCredential(mail_sender, mail_password)
        smtp.Port = 587
        smtp.Host = "mail.solvirel-e.example"
        smtp.EnableSsl = True

        If att.Count > 0 Then
            For Each a As String In att
                msg.Attachments.Add(New Attachment(a))
            Next
        End If

        Try
            smtp.Send(msg)
            ' Disposing the attachments releases their file handles, so the deletion at the end
            ' can remove the files.
            msg.Attachments.Dispose()

            msg = Nothing
            smtp = Nothing
            vista = Nothing

            MessageBox.Show("Su mensaje de correo ha sido enviado.", "Correo enviado", MessageBoxButtons.OK)
        Catch ex As Exception
            msg.Attachments.Dispose()
            MessageBox.Show("Error: " & ex.Message, "Error al enviar correo", MessageBoxButtons.OK)
        End Try

        ' Runs after both success and failure, and removes every file in the folder, not only this
        ' call's downloads.
        Dim directoryName As String = ConfigurationManager.AppSettings("carpeta_local")
        Dim filesDelete() As String = IO.Directory.GetFiles(directoryName, "*")
        For Each fileToDelete As String In filesDelete
            System.IO.File.Delete(fileToDelete)
        Next
    End Function

    Private Sub crear_directorio()
        If (Not System.IO.Directory.Exists(ConfigurationManager.AppSettings("carpeta_local"))) Then
            System.IO.Directory.CreateDirectory(ConfigurationManager.AppSettings("carpeta_local"))
        End If
    End Sub

End Class
