Imports MySql.Data.MySqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What the tests share: the database, the servers' folders, the login window and the modal dialogs.
Module Ayuda
    Public ReadOnly Servidores As String = If(Environment.GetEnvironmentVariable("CURSOS_RUN"), "/tmp/cursos_servers")
    Public Const Remota As String = "/var/www/html/portalSolvirel/uploads/cursos/"

    ' Runs the statements and returns the first value that they give.
    Function Sql(texto As String) As Object
        Using c As New MySqlConnection(ConfigurationManager.AppSettings("conexion"))
            c.Open()
            Return New MySqlCommand(texto, c).ExecuteScalar()
        End Using
    End Function

    ' Runs accion, answers every modal dialog that it opens with OK and returns their texts.
    Function Responder(accion As Action) As List(Of String)
        Dim textos As New List(Of String)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal AndAlso x.DialogResult = DialogResult.None).ToList()
                                   Dim campo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                   textos.Add(If(campo Is Nothing, f.Text, campo.GetValue(f)))
                                   f.DialogResult = DialogResult.OK
                               Next
                           End Sub
        t.Start()
        Try
            accion()
        Finally
            t.Stop()
        End Try
        Return textos
    End Function

    ' Logs in through the login window, the program's default instance, and returns its messages.
    Function Entrar(usuario As String, clave As String, Optional externo As Boolean = False) As List(Of String)
        Dim p = Cursos_Formacion.My.MyProject.Forms.Panelinicio
        p.Show()
        p.RbExterno.Checked = externo
        p.RbSolvirel.Checked = Not externo
        p.email.Text = usuario
        p.password.Text = clave
        Return Responder(AddressOf p.btn_autenticar.PerformClick)
    End Function

    ' The Curso Formación window that the last login opened, or Nothing.
    Function VentanaAbierta() As Curso_Formacion
        Return Application.OpenForms.OfType(Of Curso_Formacion).Where(Function(f) f.Visible).LastOrDefault()
    End Function
End Module
