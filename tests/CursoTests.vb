''' <summary>
''' Drives the Curso Formación window directly, without the login, against seeded courses 901 to 903
''' and employees 901 to 908. Each test loads a folder of PDFs named by DNI through the "+" button,
''' which reads course id and date from the folder name and fills one grid row per PDF. It then runs
''' the "Ejecutar" button and checks the row states, the uploads and relation rows in the database,
''' and the files on the SFTP server. The constructor clears the uploads, relations and PDF folders,
''' so each test starts with no uploads.
''' </summary>
Public Class CursoTests
    Private ReadOnly carpetas As String = Path.Combine(Path.GetTempPath(), "cursos_pdf")

    Public Sub New()
        ' Course 901 has delegation, client and a 365-day validity period; courses 902 and 903
        ' have none and show as "Común". Employee 902 has no NIF, which makes its row an error.
        Sql("DELETE FROM cursos WHERE id_curso >= 900; DELETE FROM empleados WHERE cod_empleado >= 900;
             DELETE FROM uploads; DELETE FROM empleados_uploads_cursos;
             REPLACE INTO delegaciones VALUES (901, 'Sevilla', 'SEV', 1); REPLACE INTO clientes VALUES (901, 'Constructora Sur', 'CS');
             REPLACE INTO periodos_validez VALUES (901, 365);
             INSERT INTO cursos VALUES (901, 'Prevención en obra', 'PRL', 2, 901, 901, 901), (902, 'Entrada en obra', 'EO', 11, NULL, NULL, NULL),
                                       (903, 'Prevención de incendios', 'PCI', 1, NULL, NULL, NULL);
             INSERT INTO empleados VALUES (901, NULL, 1, '90000001', '90000001A', 'Empleado Uno'), (902, NULL, 1, '90000002', NULL, 'Empleado Dos'),
                 (903, NULL, 1, '90000003', '90000003C', 'Empleado Tres'), (904, NULL, 1, '90000004', '90000004D', 'Empleado Cuatro'),
                 (905, NULL, 1, '90000005', '90000005E', 'Empleado Cinco'), (906, NULL, 1, '90000006', '90000006F', 'Empleado Seis'),
                 (907, NULL, 1, '90000007', '90000007G', 'Empleado Siete'), (908, NULL, 1, '90000008', '90000008H', 'Empleado Ocho');")
        If Directory.Exists(carpetas) Then Directory.Delete(carpetas, True)
    End Sub

    ' The window as the login opens it.
    Private Function Abrir() As Curso_Formacion
        ' The window is created directly with _auth_id set to 1001; that id is recorded as the
        ' uploader of each upload.
        Dim f As New Curso_Formacion With {._auth_id = "1001"}
        f.Show()
        Return f
    End Function

    ' A folder "<name>" holding one PDF for each DNI, chosen in the folder dialog through "+".
    Private Function Cargar(f As Curso_Formacion, nombre As String, ParamArray dnis() As String) As String
        Dim carpeta = Path.Combine(carpetas, nombre)
        Directory.CreateDirectory(carpeta)
        For Each dni In dnis
            File.WriteAllText(Path.Combine(carpeta, dni & ".pdf"), "%PDF-1.4 " & dni)
        Next
        f.FolderBrowserDialog1.SelectedPath = carpeta
        ' The folder browser is the only dialog, and answering it OK takes the preset
        ' SelectedPath.
        Assert.Equal({"Browse For Folder"}, Responder(AddressOf f.Button2.PerformClick))
        Return carpeta
    End Function

    Private Function Estados(f As Curso_Formacion) As Dictionary(Of String, String)
        ' Column 0 holds the DNI and column 2 the state.
        Return f.DataGridView1.Rows.Cast(Of DataGridViewRow).ToDictionary(Function(r) CStr(r.Cells(0).Value), Function(r) CStr(r.Cells(2).Value))
    End Function

    ' The upload of the relation's row: its file on the SFTP server holds the employee's PDF.
    Private Sub SubidoPara(empleado As Integer, curso As Integer, fecha As String, Optional filas As Integer = 1)
        Assert.Equal(filas, CInt(Sql("SELECT COUNT(*) FROM empleados_uploads_cursos WHERE id_empleado = " & empleado & " AND id_curso = " & curso)))
        Dim id = Sql("SELECT id_upload FROM empleados_uploads_cursos WHERE id_empleado = " & empleado & " AND id_curso = " & curso & " AND f_realizacion = '" & fecha & "'")
        Assert.Equal("pdf", Sql("SELECT extension FROM uploads WHERE id_upload = " & id))
        ' The file body is the one Cargar wrote; employee 901 gives "%PDF-1.4 90000001".
        Assert.Equal("%PDF-1.4 9000000" & (empleado - 900), File.ReadAllText(Remota & id & ".pdf"))
    End Sub

    <Fact>
    Public Sub ListaDeCursos_DelegacionClienteCurso_TipoMasAltoPrimero()
        Dim f = Abrir()
        Dim cursos = f.ComboBox1.Items.Cast(Of DataRowView).Select(Function(r) CStr(r("curso"))).ToList()
        ' An upper bound of index minus one means the first course appears strictly before the
        ' second. Course 902 has type 11, course 901 type 2 and course 903 type 1, so they are
        ' expected in that order.
        Assert.InRange(cursos.IndexOf("Común-Común-Entrada en obra"), 0, cursos.IndexOf("Sevilla-Constructora Sur-Prevención en obra") - 1)
        Assert.InRange(cursos.IndexOf("Sevilla-Constructora Sur-Prevención en obra"), 0, cursos.IndexOf("Común-Común-Prevención de incendios") - 1)
        Assert.Equal("", f.ComboBox1.Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub CtrlB_DejaLosCursosConTodasLasPalabras()
        Dim f = Abrir()
        f.ComboBox1.Text = "prevención sur"
        ' The key handler is private, so it is invoked by reflection. "sur" matches "Sur"
        ' regardless of case, and "Prevención de incendios" drops out because it lacks "sur".
        f.GetType().GetMethod("ComboBox1_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {f.ComboBox1, New KeyEventArgs(Keys.Control Or Keys.B)})
        Assert.Equal({"Sevilla-Constructora Sur-Prevención en obra"}, f.ComboBox1.Items.Cast(Of DataRowView).Select(Function(r) CStr(r("curso"))))
        f.Close()
    End Sub

    <Fact>
    Public Sub ElegirCurso_MuestraIdSiglasDelegacionYCliente()
        Dim f = Abrir()
        f.ComboBox1.SelectedValue = 901
        Assert.Equal({"901", "PRL", "SEV", "CS"}, {f.TextBox2.Text, f.TextBox3.Text, f.TextBox4.Text, f.TextBox5.Text})
        f.ComboBox1.SelectedValue = 902
        Assert.Equal({"902", "EO", "Común", "Común"}, {f.TextBox2.Text, f.TextBox3.Text, f.TextBox4.Text, f.TextBox5.Text})
        f.Close()
    End Sub

    <Fact>
    Public Sub CargarCarpeta_UnaFilaPorPdf_ConNombreYEstado()
        Dim f = Abrir()
        ' The folder name gives course 901 from the brackets and 15-03-2024 from the parentheses,
        ' as the next two checks show.
        Cargar(f, "Curso PRL [901] (15-03-2024)", "90000001", "90000002", "90000099")
        Assert.Equal(901, f.ComboBox1.SelectedValue)
        Assert.Equal(New Date(2024, 3, 15), f.DateTimePicker1.Value)
        ' 90000001 matches an employee with a NIF, 90000002 an employee with a NULL NIF, and
        ' 90000099 matches no employee, which leaves an empty state.
        Assert.Equal(New Dictionary(Of String, String) From {{"90000001", "Correcto"}, {"90000002", "Error"}, {"90000099", ""}}, Estados(f))
        Dim fila = f.DataGridView1.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells(0).Value = "90000001")
        ' The name is built as NIF_delegation_client_siglas_date_expiry_name, where expiry is the
        ' date plus 365 days: 15-03-2024 + 365 = 15-03-2025.
        Assert.Equal("90000001A_SEV_CS_PRL_15-03-2024_15-03-2025_Empleado Uno.pdf", fila.Cells(1).Value)
        f.Close()
    End Sub

    <Fact>
    Public Sub Ejecutar_SubeLosCorrectosYAnotaLaNuevaRelacion()
        Dim f = Abrir()
        Dim carpeta = Cargar(f, "Curso PRL [901] (15-03-2024)", "90000001", "90000002", "90000099")
        Assert.Empty(Responder(AddressOf f.Button1.PerformClick))
        ' The SFTP session and the local PDF are released.
        Assert.DoesNotContain(Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections(), Function(c) c.RemoteEndPoint.Port = 222 AndAlso c.State = Net.NetworkInformation.TcpState.Established)
        ' Opening with FileShare.None throws if the program still holds the PDF open.
        File.Open(Path.Combine(carpeta, "90000001.pdf"), FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
        Assert.Equal(New Dictionary(Of String, String) From {{"90000001", "Nuevo curso añadido con documento"}, {"90000002", "Error"}, {"90000099", ""}}, Estados(f))
        SubidoPara(901, 901, "2024-03-15")
        Assert.Equal("90000001A_SEV_CS_PRL_15-03-2024_15-03-2025_Empleado Uno", Sql("SELECT nombre_fichero FROM uploads"))
        Assert.Equal(1001, Sql("SELECT id_empleado_upload FROM uploads"))
        f.Close()
    End Sub

    <Fact>
    Public Sub Ejecutar_SinCurso_Avisa()
        Dim f = Abrir()
        Assert.Equal({"Indica un curso para asignar el pdf"}, Responder(AddressOf f.Button1.PerformClick))
        f.Close()
    End Sub

    <Fact>
    Public Sub Ejecutar_QueFallaAMedias_NoDejaNingunaFila()
        Dim f = Abrir()
        Dim carpeta = Cargar(f, "Curso PRL [901] (15-03-2024)", "90000001", "90000003")
        ' Removing the second row's PDF after loading makes the run fail after the first employee
        ' has been handled.
        File.Delete(Path.Combine(carpeta, f.DataGridView1.Rows(1).Cells(0).Value & ".pdf"))
        Assert.Single(Responder(AddressOf f.Button1.PerformClick))
        ' Zero rows in both tables means the first employee's inserts were undone as well.
        Assert.Equal(0L, Sql("SELECT (SELECT COUNT(*) FROM uploads) + (SELECT COUNT(*) FROM empleados_uploads_cursos)"))
        f.Close()
    End Sub

    <Fact>
    Public Sub Ejecutar_CursoTipo11_ConYSinDocumento()
        ' Course 902 has type 11; employee 903 holds a relation without a document and employee
        ' 904 one with upload 77.
        Sql("INSERT INTO empleados_uploads_cursos (id_empleado, id_curso, f_realizacion, id_upload) VALUES (903, 902, '2023-01-10', NULL), (904, 902, '2023-01-10', 77)")
        Dim f = Abrir()
        Cargar(f, "Entrada [902] (15-03-2024)", "90000003", "90000004")
        Assert.Empty(Responder(AddressOf f.Button1.PerformClick))
        Assert.Equal(New Dictionary(Of String, String) From {{"90000003", "Añadido documento a curso existente"}, {"90000004", "El curso y el documento ya existen"}}, Estados(f))
        ' Employee 903 ends with a single relation row, now dated 15-03-2024 and holding the new
        ' upload, rather than a second row.
        SubidoPara(903, 902, "2024-03-15")
        Assert.Equal(77, Sql("SELECT id_upload FROM empleados_uploads_cursos WHERE id_empleado = 904 AND f_realizacion = '2023-01-10'"))
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM uploads"))
        f.Close()
    End Sub

    <Fact>
    Public Sub Ejecutar_MismaFechaYOtraFecha_ConYSinDocumento()
        ' Course 901: employees 905 and 906 already hold the same date, 907 and 908 an older one;
        ' 905 and 907 have no document, 906 and 908 have one.
        Sql("INSERT INTO empleados_uploads_cursos (id_empleado, id_curso, f_realizacion, id_upload) VALUES
             (905, 901, '2024-03-15', NULL), (906, 901, '2024-03-15', 77), (907, 901, '2023-01-10', NULL), (908, 901, '2023-01-10', 78)")
        Dim f = Abrir()
        Cargar(f, "Curso PRL [901] (15-03-2024)", "90000005", "90000006", "90000007", "90000008")
        Assert.Empty(Responder(AddressOf f.Button1.PerformClick))
        Assert.Equal(New Dictionary(Of String, String) From {{"90000005", "Nuevo curso añadido con documento"}, {"90000006", "El curso y el documento ya existen"},
                     {"90000007", "Nuevo curso añadido con documento"}, {"90000008", "El curso y el documento ya existen"}}, Estados(f))
        SubidoPara(905, 901, "2024-03-15")
        ' 907 keeps its old row and gains a new dated row, hence two rows.
        SubidoPara(907, 901, "2024-03-15", 2)
        ' SUM skips NULL, so 77 + 78 = 155 shows that 906 and 908 keep their uploads and that
        ' 907's old row is still without one.
        Assert.Equal(155L, Sql("SELECT SUM(id_upload) FROM empleados_uploads_cursos WHERE id_empleado IN (906, 908) OR f_realizacion = '2023-01-10'"))
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM uploads"))
        f.Close()
    End Sub
End Class
