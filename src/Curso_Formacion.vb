' Lets a user pick a folder of PDF files for one training course and links each file to an
' employee's course record. Button2_Click reads the course id and completion date from the folder
' name and adds one grid row per PDF. consulta_datos_subir then matches each file's name part
' against empleados.dni_num and fills in the employee data, the target file name and a status.
' Button1_Click walks the rows marked "Correcto", uploads each file by SFTP under the id of a new
' uploads row, and inserts or updates the employee-course record inside one database transaction.
' The course combo box, loaded on form load and filterable with Ctrl+B, sets the course, and every
' method reaches the grid's columns by the fixed index set in Load.
Imports MySql.Data.MySqlClient
Imports System.IO
Imports Renci.SshNet

Public Class Curso_Formacion
    ''' <summary>
    ''' Single connection shared by every handler. Each handler checks isOpen before abrirConexion,
    ''' and several call cerrarConexion when done, so a handler that triggers another must reopen
    ''' the connection afterwards, as Button2_Click does.
    ''' </summary>
    Dim cnx As New Conexion
    Dim cnx2 As New Conexion

    ''' <summary>
    ''' Reader reused by every query in the form; each read loop closes it before the next statement
    ''' runs on cnx.
    ''' </summary>
    Dim lect As MySqlDataReader
    ''' <summary>
    ''' Id of the user doing the upload, written into id_empleado_upload, id_empleado_mod and
    ''' id_empleado_creacion, or as SQL Null when it equals 0.
    ''' </summary>
    Public _auth_id As String
    Public _permisos As ArrayList
    ''' <summary>
    ''' Full course list bound at load; the Ctrl+B search binds filtered copies and never changes
    ''' this table.
    ''' </summary>
    Dim tabla_cursos As New DataTable

    Private Sub SubirArchivos_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'cargar resto de combobox
        RemoveHandler ComboBox1.SelectedIndexChanged, AddressOf ComboBox1_SelectedIndexChanged
        ' SelectedIndexChanged is detached while the list binds, so filling the combo box does not
        ' run the per-course lookup. The empty selection set next leaves no course chosen until
        ' the user picks one.
        cargarcursos(ComboBox1, tabla_cursos)
        ComboBox1.ResetText()
        ComboBox1.SelectedIndex = -1
        AddHandler ComboBox1.SelectedIndexChanged, AddressOf ComboBox1_SelectedIndexChanged

        DataGridView1.Visible = True

        ' Columns are added in a fixed order and later code addresses them by index: 0 file name,
        ' 1 assigned name, 2 status, 3 dni_sf, 4 expiry, 5 course initials, 6 validity, 7
        ' delegation, 8 client initials, 9 full name, 10 employee code, 11 course id, 12
        ' completion date. Adding, removing or reordering a column shifts every index used in
        ' Button1_Click, Button2_Click and consulta_datos_subir.
        Dim Column1 As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column1)
        Column1.Name = "Archivo_a_subir"
        Column1.Width = 100
        Column1.Visible = True

        Dim Column_nombrepdfasignado As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column_nombrepdfasignado)
        Column_nombrepdfasignado.Name = "Nombre_asignado"
        Column_nombrepdfasignado.Width = 375
        Column_nombrepdfasignado.Visible = True


        Dim Column2 As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column2)
        Column2.Name = "Correcto"
        Column2.Width = 300
        Column2.Visible = True

        ' Columns from here on are hidden; they carry per-row data that consulta_datos_subir and
        ' Button1_Click read back by index.
        Dim Column_dnisf As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column_dnisf)
        Column_dnisf.Name = "dni_sf"
        Column_dnisf.Width = 45
        Column_dnisf.Visible = False

        Dim Column_caducidad As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column_caducidad)
        Column_caducidad.Name = "Caducidad"
        Column_caducidad.Width = 100
        Column_caducidad.Visible = False

        Dim Column_siglascurso As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column_siglascurso)
        Column_siglascurso.Name = "Siglas_curso"
        Column_siglascurso.Width = 100
        Column_siglascurso.Visible = False

        Dim Column_vigencia As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column_vigencia)
        Column_vigencia.Name = "Vigencia"
        Column_vigencia.Width = 100
        Column_vigencia.Visible = False

        Dim Column_delegacion As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column_delegacion)
        Column_delegacion.Name = "Delegacion"
        Column_delegacion.Width = 100
        Column_delegacion.Visible = False

        Dim Column_Siglascliente As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column_Siglascliente)
        Column_Siglascliente.Name = "Siglas_cliente"
        Column_Siglascliente.Width = 100
        Column_Siglascliente.Visible = False

        Dim Column_nombrecompleto As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column_nombrecompleto)
        Column_nombrecompleto.Name = "Nombre_completo"
        Column_nombrecompleto.Width = 100
        Column_nombrecompleto.Visible = False

        Dim Column_codigo_empleado As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column_codigo_empleado)
        Column_codigo_empleado.Name = "Cod_empleado"
        Column_codigo_empleado.Width = 100
        Column_codigo_empleado.Visible = False

        Dim Column_codigo_curso As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column_codigo_curso)
        Column_codigo_curso.Name = "Cod_curso"
        Column_codigo_curso.Width = 100
        Column_codigo_curso.Visible = False

        Dim Column_fecha_realizacion As New DataGridViewTextBoxColumn()
        DataGridView1.Columns.Add(Column_fecha_realizacion)
        Column_fecha_realizacion.Name = "fecha_realizac"
        Column_fecha_realizacion.Width = 100
        Column_fecha_realizacion.Visible = False

    End Sub

    ''' <summary>
    ''' Uploads every grid row whose status is "Correcto" and records it in the database. Rows with
    ''' any other status, including rows already processed, are skipped, so a second click does not
    ''' send the same files again.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim nombre_fichero_pdf As String
        Dim id_empleado As Integer
        Dim id_curso As Integer
        ' Folder chosen in Button2_Click; the local file for a row is this folder, plus column 0,
        ' plus ".pdf".
        Dim dir_ubicacion = TextBox1.Text + Path.DirectorySeparatorChar
        Dim fecha As Date = DateTimePicker1.Value
        ' SQL fragment for the completion date. It formats the picker date with the current
        ' culture's short date and parses it as day/month/year, so the two agree only where the
        ' short date is written that way. For example, 15/03/2024 becomes
        ' STR_TO_DATE('15/03/2024', '%d/%m/%Y').
        Dim fecha_q = " STR_TO_DATE('" + fecha.ToShortDateString + "', '%d/%m/%Y') "
        Dim estado As String
        Dim nombre_fichero_local As String
        ' A course must be selected, but the course id actually used for each row comes from
        ' column 11, not from the combo box.
        If (ComboBox1.Text = "") Then
            MsgBox("Indica un curso para asignar el pdf")
            Exit Sub

        Else
            If Not cnx.isOpen Then
                cnx.abrirConexion()
            End If
            ' One transaction on cnx's connection spans the whole loop; it is committed after the
            ' last row or rolled back in the catch. The SFTP transfers are not part of it.
            cnx.mytrans = cnx.conexion.BeginTransaction
            Try
                'recorrer filas del datagrid
                For Each row As DataGridViewRow In DataGridView1.Rows
                    ' Column 2 holds the status set by consulta_datos_subir; only rows whose
                    ' employee was found with a dni_sf carry "Correcto".
                    estado = DataGridView1.Item(2, row.Index).Value
                    If estado <> "Correcto" Then Continue For
                    nombre_fichero_pdf = DataGridView1.Item(1, row.Index).Value.ToString 'nombre del fichero pdf añadido
                    id_empleado = DataGridView1.Item(10, row.Index).Value 'ID de empleado en la BBDD de la empresa
                    id_curso = DataGridView1.Item(11, row.Index).Value
                    nombre_fichero_local = DataGridView1.Item(0, row.Index).Value.ToString + ".pdf" 'fichero pdf original en la carpeta

                    ' The assigned name is split at its first dot. The text before the dot is
                    ' stored as nombre_fichero, and the text after it is stored as extension and
                    ' also names the remote file.
                    Dim nombre_fichero_pdf_sin_ext = MySqlHelper.EscapeString(nombre_fichero_pdf.Split(".")(0))
                    Dim nombre_fichero_pdf_ext = nombre_fichero_pdf.Split(".")(1)

                    Dim id_estado = 3 'id estado en la tabla uploads
                    Dim fecha_actual As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")


                    'parámetros de búsqueda para ver si el curso existe en la BBDD
                    Dim id_curso_empleado As Integer = -1
                    ' -1 means "not found". If the query returns no row these values stay -1, and
                    ' id_curso_empleado staying -1 selects the new-record branch.
                    Dim bbdd_id_empleado As Integer = -1
                    Dim bbdd_id_curso As Integer = -1
                    Dim bbdd_f_realizacion As String
                    Dim bbdd_id_upload As Integer = -1
                    Dim bbdd_id_tipo_curso As Integer = -1

                    If (estado = "Correcto") Then
                        'Buscar relación en la tabla empleados_uploads_cursos de empleado - curso (BBDD empleados cursos)
                        Dim sql0 = "SELECT e.id_curso_empleado, e.id_empleado, e.id_curso, e.f_realizacion, e.id_upload, c.id_tipo_curso FROM empleados_uploads_cursos AS e 
                                    LEFT JOIN cursos AS c ON c.id_curso=e.id_curso WHERE e.id_empleado = " + id_empleado.ToString + " AND e.id_curso = " + id_curso.ToString + " AND e.f_realizacion = (select max(eu.f_realizacion) from 
                                    empleados_uploads_cursos as eu WHERE eu.id_empleado = " + id_empleado.ToString + " AND eu.id_curso = " + id_curso.ToString + ")"

                        ' sql0 returns the employee's most recent record for this course, meaning
                        ' the highest f_realizacion, together with its course type. If several
                        ' rows share that date, the last one read in the loop wins.
                        lect = cnx.consulta(sql0)
                        While lect.Read
                            id_curso_empleado = lect.Item("id_curso_empleado")
                            bbdd_id_empleado = lect.Item("id_empleado")
                            bbdd_id_curso = lect.Item("id_curso")
                            bbdd_f_realizacion = lect.Item("f_realizacion")
                            ' A record without a document has a NULL id_upload; it is mapped to -1
                            ' so the branches below can test for it.
                            bbdd_id_upload = IIf(IsDBNull(lect.Item("id_upload")), -1, lect.Item("id_upload"))
                            bbdd_id_tipo_curso = lect.Item("id_tipo_curso")
                        End While
                        lect.Close()

                        ' Three cases follow: no record at all, an existing record of course type
                        ' 11, and an existing record of another type. The last case is split by
                        ' whether the completion date matches.
                        If id_curso_empleado = -1 Then
                            'Si no existe la relación empleado_curso ni el curso, crear un nuevo curso con toda la info asociada        
                            'primero se sube el archivo y recuperamos el ID del archivo añadido (para añadir chk)
                            Dim sql1 = "INSERT INTO uploads (nombre_fichero, extension, id_estado, id_empleado_upload, id_tipo_fichero, fh_upload) VALUES ('" + nombre_fichero_pdf_sin_ext + "', '" + MySqlHelper.EscapeString(nombre_fichero_pdf_ext) + "', " + id_estado.ToString + ", " + IIf(_auth_id = 0, "Null", _auth_id) + ", 1 , '" + fecha_actual + "')"
                            ' Each branch that attaches a document follows the same steps. It
                            ' inserts the uploads row, takes its id from cnx.ultimo_id, uploads
                            ' the file under that id, then links the id to the course record. For
                            ' example, id 57 with extension pdf gives the remote file 57.pdf.
                            cnx.manipuladorDatos(sql1)

                            Dim ultimoID As Long = cnx.ultimo_id("uploads")
                            'subimos archivo
                            Using client As New SftpClient(ConfigurationManager.AppSettings("sftp_host"), 222, ConfigurationManager.AppSettings("sftp_usuario"), ConfigurationManager.AppSettings("sftp_password"))
                                ' Host, user and password come from appSettings, and port 222 is
                                ' fixed. A failed connect, a missing directory or a missing local
                                ' file throws, which ends the loop and rolls the database back.
                                client.Connect()
                                client.ChangeDirectory("/var/www/html/portalSolvirel/uploads/cursos/")
                                ' FileMode.Open requires the local file to exist already; column 0
                                ' names it without its extension.
                                Using fs As New IO.FileStream(dir_ubicacion + nombre_fichero_local, FileMode.Open)
                                    client.BufferSize = 4096
                                    client.UploadFile(fs, ultimoID.ToString + "." + nombre_fichero_pdf_ext)
                                End Using
                            End Using

                            ' New record with the picked completion date, linked to the upload;
                            ' the current user is recorded as both creator and last modifier.
                            Dim sql4 = "INSERT INTO empleados_uploads_cursos (id_empleado, id_curso,f_realizacion, id_upload, id_empleado_mod, fh_ult_mod, id_empleado_creacion, fh_creacion)
                                        VALUES (" + id_empleado.ToString + ", " + id_curso.ToString + ", " + fecha_q + ", " + ultimoID.ToString + ", " + IIf(_auth_id = 0, "Null", _auth_id) + ", Now(), " + IIf(_auth_id = 0, "Null", _auth_id) + ", Now())" 'ambos id_empleados son el que crea el curso, aunque se puede hacer que uno u otro sean un select distinto
                            cnx.manipuladorDatos(sql4)
                            ' Overwriting the status keeps this row from being processed again on
                            ' a later click.
                            DataGridView1.Item(2, row.Index).Value = "Nuevo curso añadido con documento"
                        Else
                            'Si ya existe la relación empleado_curso
                            If (bbdd_id_tipo_curso = 11) Then 'COMUNES ENTRADA EN OBRA
                                If bbdd_id_upload = -1 Then 'Y por ANTERIOR no tenía documento asociado
                                    'cargamos documento
                                    Dim sql5 = "INSERT INTO uploads (nombre_fichero, extension, id_estado, id_empleado_upload, id_tipo_fichero, fh_upload) VALUES ('" + nombre_fichero_pdf_sin_ext + "', '" + MySqlHelper.EscapeString(nombre_fichero_pdf_ext) + "', " + id_estado.ToString + ", " + IIf(_auth_id = 0, "Null", _auth_id) + ", 1 , '" + fecha_actual + "')"
                                    cnx.manipuladorDatos(sql5)

                                    Dim ultimoID As Long = cnx.ultimo_id("uploads")
                                    'subimos archivo
                                    Using client As New SftpClient(ConfigurationManager.AppSettings("sftp_host"), 222, ConfigurationManager.AppSettings("sftp_usuario"), ConfigurationManager.AppSettings("sftp_password"))
                                        client.Connect()
                                        client.ChangeDirectory("/var/www/html/portalSolvirel/uploads/cursos/")
                                        Using fs As New IO.FileStream(dir_ubicacion + nombre_fichero_local, FileMode.Open)
                                            client.BufferSize = 4096
                                            client.UploadFile(fs, ultimoID.ToString + "." + nombre_fichero_pdf_ext)
                                        End Using
                                    End Using

                                    'insertamos en la BBDD la relación
                                    Dim sql6 = "INSERT INTO empleados_uploads_cursos (id_curso_empleado, f_realizacion, id_upload, id_empleado_mod, fh_ult_mod) SELECT e.id_curso_empleado, " + fecha_q + " AS f_realizacion, " + ultimoID.ToString + " 
                                    AS id_upload, " + IIf(_auth_id = 0, "Null", _auth_id) + " AS id_empleado_mod, '" + fecha_actual + "' AS fh_ult_mod FROM empleados_uploads_cursos AS e 
                                    LEFT JOIN cursos AS c ON c.id_curso=e.id_curso WHERE e.id_empleado = " + id_empleado.ToString + " AND e.id_curso = " + id_curso.ToString + " AND e.f_realizacion = (select max(eu.f_realizacion) from 
                                    empleados_uploads_cursos as eu WHERE eu.id_empleado = " + id_empleado.ToString + " AND eu.id_curso = " + id_curso.ToString + ") ON DUPLICATE KEY UPDATE f_realizacion = VALUES (f_realizacion), id_upload = VALUES (id_upload), id_empleado_mod = VALUES (id_empleado_mod), fh_ult_mod = VALUES (fh_ult_mod)"
                                    ' The SELECT feeds back the id_curso_empleado of the latest
                                    ' record. Where that column is a unique key, ON DUPLICATE KEY
                                    ' UPDATE turns the insert into an update of that record,
                                    ' setting the new completion date, upload id, modifier and
                                    ' time.
                                    cnx.manipuladorDatos(sql6)
                                    DataGridView1.Item(2, row.Index).Value = "Añadido documento a curso existente"
                                Else
                                    ' The existing document is left as it is and nothing is
                                    ' uploaded.
                                    DataGridView1.Item(2, row.Index).Value = "El curso y el documento ya existen"
                                End If
                            Else

                                ' CDate parses the date text read from the database and compares
                                ' it, date only, with the picker date.
                                If CDate(bbdd_f_realizacion) = fecha.Date Then 'si tenia ese curso y ademas la misma fecha de realizacion
                                    If bbdd_id_upload = -1 Then 'Y por ANTERIOR no tenía documento asociado

                                        'cargamos documento
                                        Dim sql = "INSERT INTO uploads (nombre_fichero, extension, id_estado, id_empleado_upload, id_tipo_fichero, fh_upload) VALUES ('" + nombre_fichero_pdf_sin_ext + "', '" + MySqlHelper.EscapeString(nombre_fichero_pdf_ext) + "', " + id_estado.ToString + ", " + IIf(_auth_id = 0, "Null", _auth_id) + ", 1 , '" + fecha_actual + "')"
                                        cnx.manipuladorDatos(sql)

                                        Dim ultimoID As Long = cnx.ultimo_id("uploads")
                                        'subimos archivo
                                        Using client As New SftpClient(ConfigurationManager.AppSettings("sftp_host"), 222, ConfigurationManager.AppSettings("sftp_usuario"), ConfigurationManager.AppSettings("sftp_password"))
                                            client.Connect()
                                            client.ChangeDirectory("/var/www/html/portalSolvirel/uploads/cursos/")
                                            Using fs As New IO.FileStream(dir_ubicacion + nombre_fichero_local, FileMode.Open)
                                                client.BufferSize = 4096
                                                client.UploadFile(fs, ultimoID.ToString + "." + nombre_fichero_pdf_ext)
                                            End Using
                                        End Using

                                        'insertamos en la BBDD la relación
                                        Dim sql3 = "INSERT INTO empleados_uploads_cursos (id_curso_empleado, id_upload, id_empleado_mod, fh_ult_mod) SELECT e.id_curso_empleado, " + ultimoID.ToString + " AS id_upload, " + IIf(_auth_id = 0, "Null", _auth_id) + " AS id_empleado_mod, '" + fecha_actual + "' AS fh_ult_mod  FROM empleados_uploads_cursos AS e 
                                    LEFT JOIN cursos AS c ON c.id_curso=e.id_curso WHERE e.id_empleado = " + id_empleado.ToString + " AND e.id_curso = " + id_curso.ToString + " AND e.f_realizacion = (select max(eu.f_realizacion) from 
                                    empleados_uploads_cursos as eu WHERE eu.id_empleado = " + id_empleado.ToString + " AND eu.id_curso = " + id_curso.ToString + ") ON DUPLICATE KEY UPDATE id_upload = VALUES (id_upload), id_empleado_mod = VALUES (id_empleado_mod), fh_ult_mod = VALUES (fh_ult_mod)"
                                        ' Same update pattern as for course type 11, but without
                                        ' f_realizacion, because the date already matches.
                                        cnx.manipuladorDatos(sql3)
                                        DataGridView1.Item(2, row.Index).Value = "Nuevo curso añadido con documento"
                                    Else
                                        DataGridView1.Item(2, row.Index).Value = "El curso y el documento ya existen"
                                    End If

                                Else 'cuando ya tenia el curso, pero diferente fecha
                                    ' A different date on a record that has no document creates a
                                    ' further record for the new date and leaves the older one in
                                    ' place. On the next run, sql0 returns whichever of the two
                                    ' has the later date.
                                    If bbdd_id_upload = -1 Then 'Y por ANTERIOR no tenía documento asociado

                                        'cargamos documento
                                        Dim sql5 = "INSERT INTO uploads (nombre_fichero, extension, id_estado, id_empleado_upload, id_tipo_fichero, fh_upload) VALUES ('" + nombre_fichero_pdf_sin_ext + "', '" + MySqlHelper.EscapeString(nombre_fichero_pdf_ext) + "', " + id_estado.ToString + ", " + IIf(_auth_id = 0, "Null", _auth_id) + ", 1 , '" + fecha_actual + "')"
                                        cnx.manipuladorDatos(sql5)

                                        Dim ultimoID As Long = cnx.ultimo_id("uploads")
                                        'subimos archivo
                                        Using client As New SftpClient(ConfigurationManager.AppSettings("sftp_host"), 222, ConfigurationManager.AppSettings("sftp_usuario"), ConfigurationManager.AppSettings("sftp_password"))
                                            client.Connect()
                                            client.ChangeDirectory("/var/www/html/portalSolvirel/uploads/cursos/")
                                            Using fs As New IO.FileStream(dir_ubicacion + nombre_fichero_local, FileMode.Open)
                                                client.BufferSize = 4096
                                                client.UploadFile(fs, ultimoID.ToString + "." + nombre_fichero_pdf_ext)
                                            End Using
                                        End Using

                                        'insertamos en la BBDD el nuevo curso
                                        Dim sql4 = "INSERT INTO empleados_uploads_cursos (id_empleado, id_curso,f_realizacion, id_upload, id_empleado_mod, fh_ult_mod, id_empleado_creacion, fh_creacion)
                                        VALUES (" + id_empleado.ToString + ", " + id_curso.ToString + ", " + fecha_q + ", " + ultimoID.ToString + ", " + IIf(_auth_id = 0, "Null", _auth_id) + ", Now(), " + IIf(_auth_id = 0, "Null", _auth_id) + ", Now())"
                                        cnx.manipuladorDatos(sql4)
                                        DataGridView1.Item(2, row.Index).Value = "Nuevo curso añadido con documento"
                                    Else
                                        ' When the latest record already has a document, no new
                                        ' record is created for the different date.
                                        DataGridView1.Item(2, row.Index).Value = "El curso y el documento ya existen"
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                cnx.mytrans.Commit()
                cnx.cerrarConexion()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
                ' Rollback undoes the database work for all rows. Statuses already written to the
                ' grid earlier in the loop are not reset, and files already sent stay on the
                ' server.
                cnx.mytrans.Rollback()
                cnx.cerrarConexion()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Fills the given combo box from tbl with every course, ordered by id_tipo_curso descending.
    ''' Each course shows as delegation-client-name, with 'Común' for a missing delegation or
    ''' client, and id_curso is kept as the value.
    ''' </summary>
    Private Sub cargarcursos(ByVal sender As ComboBox, ByVal tbl As DataTable)

        If Not cnx.isOpen Then
            cnx.abrirConexion()
        End If

        Dim sql = "SELECT
c.id_curso,
CONCAT(IF(ISNULL(c.id_delegacion),'Común',d.delegacion), '-',IF(ISNULL(cl.cliente),'Común',cl.cliente), '-', c.curso) as curso
FROM
cursos AS c
LEFT JOIN delegaciones as d ON d.id_delegacion=c.id_delegacion AND d.id_empresa=1
LEFT JOIN clientes as cl ON cl.id_cliente=c.id_cliente
ORDER BY id_tipo_curso DESC"

        Dim adaptador = New MySqlDataAdapter(sql, cnx.conexion)

        ' Clearing first keeps a reload from duplicating rows. tabla_cursos also stays the full
        ' list that the Ctrl+B filter searches.
        tbl.Clear()
        adaptador.Fill(tbl)

        ' Binding the DataSource selects an item, which is why Load detaches SelectedIndexChanged
        ' around this call.
        sender.DataSource = tbl
        sender.DisplayMember = "curso"
        sender.ValueMember = "id_curso"

        ' The connection is closed after the fill, so the next handler reopens it.
        cnx.cerrarConexion()
    End Sub

    ''' <summary>
    ''' Ctrl+B turns the text typed in the combo box into a filter in which each space-separated
    ''' word must appear in the course label, in any order. For example, "prl obra" gives "curso
    ''' like '%prl%' and curso like '%obra%'". Empty text yields one empty word, '%%', which matches
    ''' every course.
    ''' </summary>
    Private Sub ComboBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles ComboBox1.KeyDown
        Dim number As Integer
        Dim criteria As String

        If (e.KeyData = (Keys.B Or Keys.Control)) Then

            'Dim input One at a time
            number = sender.Text.ToString.Split(" ").Count
            For I = 0 To (number - 1)
                ' Single quotes are doubled so a word cannot end the quoted literal in the filter
                ' expression.
                Dim palabra As String = sender.Text.ToString.Split(" ")(I).Replace("'", "''")

                If (I = 0) Then
                    criteria = "curso like '%" + palabra + "%'"
                Else

                    criteria = criteria + " and curso like '%" + palabra + "%'"
                End If
            Next

            ' Binding to a filtered copy leaves tabla_cursos whole, so each search starts again
            ' from the full list.
            sender.DataSource = seleccionarDentroTabla(criteria, tabla_cursos)
            sender.DisplayMember = "curso"
            sender.ValueMember = "id_curso"

        End If
    End Sub

    ''' <summary>
    ''' Returns a new table with the source schema and copies of the rows that match the
    ''' DataTable.Select filter. No match gives an empty table, and a malformed filter throws.
    ''' </summary>
    Private Function seleccionarDentroTabla(ByVal selectFilter As String, ByVal sourceDataTable As DataTable) As DataTable
        ' Create a result datatable which contains just set of columns from source datatable
        Dim resultDataTable As DataTable = sourceDataTable.Clone

        ' Find DataView for total selected rows
        Dim sourceDataRowCollection As DataRow() = sourceDataTable.[Select](selectFilter)

        ' Merge source datarow collection with result data table
        For Each rowItem As DataRow In sourceDataRowCollection
            ' Copy complete row to result data table
            resultDataTable.ImportRow(rowItem)
        Next
        Return resultDataTable
    End Function

    ''' <summary>
    ''' Loads a folder of PDFs for upload. The folder path must contain the course id in square
    ''' brackets and the completion date in parentheses. For example, "PRL [42] (15/03/2024)" gives
    ''' id_curso 42 and date "15/03/2024". A path lacking either pair throws on the index, and the
    ''' catch shows the message.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim listado As New ArrayList
        Dim tbl_formacion As New DataTable

        ' Rows from a previous folder are discarded before the new one is read.
        DataGridView1.Rows.Clear()
        If Not cnx.isOpen Then
            cnx.abrirConexion()
        End If

        Dim ubicacion_pdfs As String
        Dim dni_a_sustituir As String
        Dim dni_db As String
        Dim siglas_curso As String
        Dim vigencia_curso As String
        Dim delegacion_curso As String
        Dim siglas_cliente As String
        Dim id_curso As Integer
        Dim fecha_realizacion As String
        Dim caducidad_real As String

        Try
            With FolderBrowserDialog1
                .RootFolder = Environment.SpecialFolder.MyComputer
                .Description = "Seleccionar carpeta con archivos pdf para subir el curso seleccionado"
                .ShowNewFolderButton = True

                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    TextBox1.Text = .SelectedPath
                    ubicacion_pdfs = TextBox1.Text 'ubicación de los pdf a subir

                    ' Takes the text between the first "[" and the next "]", and between the first
                    ' "(" and the next ")", of the full path, so brackets earlier in the path are
                    ' picked up first.
                    id_curso = .SelectedPath.Split("[")(1).Split("]")(0)
                    fecha_realizacion = .SelectedPath.Split("(")(1).Split(")")(0)
                    ' Setting SelectedValue fires ComboBox1_SelectedIndexChanged, which clears the
                    ' grid and closes cnx. It runs before any rows are added, which is why the
                    ' connection is reopened just below.
                    ComboBox1.SelectedValue = id_curso
                    DateTimePicker1.Value = DateValue(fecha_realizacion)


                    If Not cnx.isOpen Then
                        cnx.abrirConexion()
                    End If

                    'Buscar el caso de cliente del curso
                    'bucar por id_delegacion e id_cliente clientes y else comun

                    Dim sql = "SELECT
        c.siglas,
        IF(ISNULL(v.int_dias),'Sin Caducidad', v.int_dias) as Vigencia,
        IF(ISNULL(d.cod_delegacion), 'Comun', d.cod_delegacion) as Delegacion,
        IF(ISNULL(cl.siglas),'Comun',cl.siglas)	as Cliente
        FROM
        	cursos as c
        LEFT JOIN delegaciones as d ON d.id_delegacion=c.id_delegacion
        LEFT JOIN clientes as cl ON cl.id_cliente=c.id_cliente
        LEFT JOIN periodos_validez as v ON v.id_periodo_validez=c.id_periodo_validez
        	WHERE c.id_curso = " + id_curso.ToString

                    ' If several rows come back, the last row read decides these values, which are
                    ' then copied into every file row added below.
                    lect = cnx.consulta(sql)
                    While lect.Read
                        siglas_curso = IIf(IsDBNull(lect.Item("siglas")), "", lect.Item("siglas"))
                        vigencia_curso = IIf(IsDBNull(lect.Item("Vigencia")), "Sin Caducidad", lect.Item("Vigencia"))
                        ' Both 'Comun' from the SQL and NULL become an empty string, so the
                        ' assigned name later omits that part.
                        delegacion_curso = IIf(IsDBNull(lect.Item("Delegacion")), "", IIf(lect.Item("Delegacion") = "Comun", "", lect.Item("Delegacion")))
                        siglas_cliente = IIf(IsDBNull(lect.Item("Cliente")), "", IIf(lect.Item("Cliente") = "Comun", "", lect.Item("Cliente")))
                        ' With no validity period, the expiry is the fixed "0000-00-00". Otherwise
                        ' it is the picker date plus int_dias days, written with DateTime.ToString
                        ' in the current culture. For example, 15/03/2024 plus 365 days gives
                        ' 15/03/2025 with a time part.
                        Dim caducidad As Boolean = If(vigencia_curso = "Sin Caducidad", True, False)
                        Dim cadu_eterna = "0000-00-00"
                        Dim date_potencial As DateTime = DateTimePicker1.Value
                        date_potencial = date_potencial.AddDays(Val(vigencia_curso))
                        caducidad_real = IIf(caducidad = True, cadu_eterna, date_potencial.ToString)
                    End While
                    lect.Close()

                    ' Only PDFs directly in the folder are read; subfolders are ignored.
                    For Each foundFile As String In My.Computer.FileSystem.GetFiles(
                           TextBox1.Text, FileIO.SearchOption.SearchTopLevelOnly, "*.pdf")
                        ' Removing the folder prefix and cutting at the first dot leaves the name
                        ' part used as dni_num, so 12345678.pdf gives 12345678.
                        dni_a_sustituir = foundFile.Replace(ubicacion_pdfs + Path.DirectorySeparatorChar, "") 'eliminar la ubicación de los pdf
                        dni_db = dni_a_sustituir.Split(".")(0) 'se elimina la extension

                        ' listado keeps each name once for the query, while every file still gets
                        ' its own row. Files with the same name part therefore all receive the
                        ' same employee data.
                        If Not listado.Contains(dni_db) Then
                            listado.Add(dni_db)
                        End If

                        ' The 13 values follow the column order from Load. Status, dni_sf, name
                        ' and code stay empty until consulta_datos_subir fills them. Rows it does
                        ' not match keep an empty status and are skipped by Button1_Click.
                        DataGridView1.Rows.Add(dni_db, "", "", "", caducidad_real, siglas_curso, vigencia_curso, delegacion_curso, siglas_cliente, "", "", id_curso, fecha_realizacion)
                        DataGridView1.AllowUserToAddRows = False
                    Next
                    ' Matches the collected names against the employees table and fills in the
                    ' matching rows.
                    consulta_datos_subir(listado, tbl_formacion)

                End If
            End With
            cnx.cerrarConexion()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the rows and the columns that Load added.
    ''' </summary>
    Private Sub SubirArchivos_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        DataGridView1.Rows.Clear()
        DataGridView1.Columns.Clear()
    End Sub

    ''' <summary>
    ''' Looks up employees by dni_num for the names in listado and updates every grid row whose
    ''' column 0 equals a dni_num that was found. An empty list returns at once, since IN () would
    ''' not be valid SQL.
    ''' </summary>
    Private Sub consulta_datos_subir(ByVal listado As ArrayList, ByVal tbl As DataTable)
        If listado.Count = 0 Then Exit Sub
        Dim Dnis As String = Nothing
        Dim dnis_sql As New List(Of String)
        For Each dni As Object In listado
            ' Each value is escaped and quoted, giving a list such as '111', '222'.
            dnis_sql.Add("'" + MySqlHelper.EscapeString(dni.ToString) + "'")
        Next
        Dnis = String.Join(", ", dnis_sql)

        If Not cnx.isOpen Then
            cnx.abrirConexion()
        End If

        Dim sql As String = "SELECT dni_num, dni_sf, nombre_completo, cod_empleado FROM empleados WHERE dni_num IN (" + Dnis + ")"

        Dim adaptador = New MySqlDataAdapter(sql, cnx.conexion)

        ' tbl is cleared before filling, so only this query's rows are compared.
        tbl.Clear()
        adaptador.Fill(tbl)

        'recorrer tabla para ir viendo en el datagrid los que existen en la BBDD y los que no exiten
        ' Iterate through DataTable
        For recorrido = 0 To tbl.Rows.Count - 1
            ' Column 0 of the result is dni_num, compared below with each row's file name part.
            ' Grid rows with no matching employee keep their empty status.
            Dim dni_num As String = tbl.Rows(recorrido).Item(0)

            ' Iterate through Rows in DataGridView
            For Each row As DataGridViewRow In DataGridView1.Rows
                If (row.Cells(0).Value = dni_num) Then
                    'Lo actualizamos cuando coincida el DNI_NUM
                    DataGridView1.Item(3, row.Index).Value = tbl.Rows(recorrido).Item(1) 'Actualizamos el dni_sf del empleado encontrado dentro del datagridview
                    DataGridView1.Item(9, row.Index).Value = tbl.Rows(recorrido).Item(2) 'Actualizamos el nombre completo del empleado encontrado dentro del datagridview
                    DataGridView1.Item(10, row.Index).Value = tbl.Rows(recorrido).Item(3) 'Actualizamos el codigo del empleado encontrado dentro del datagridview
                    ' The assigned name is built from dni_sf, then _delegation and _client only
                    ' when not empty, then _course initials, _completion date as dd-MM-yyyy,
                    ' _expiry, _full name and .pdf. The expiry is "Sin Caducidad" for 0000-00-00;
                    ' otherwise it is the text before the first space, with slashes turned into
                    ' dashes. For example, dni_sf X1, no delegation, client CL, initials PRL, date
                    ' 15/03/2024, expiry "15/03/2025 0:00:00" and name NOMBRE give
                    ' X1_CL_PRL_15-03-2024_15-03-2025_NOMBRE.pdf.
                    DataGridView1.Item(1, row.Index).Value = DataGridView1.Item(3, row.Index).Value & IIf(DataGridView1.Item(7, row.Index).Value = "", "", "_" & DataGridView1.Item(7, row.Index).Value) & IIf(DataGridView1.Item(8, row.Index).Value = "", "", "_" & DataGridView1.Item(8, row.Index).Value) & "_" & DataGridView1.Item(5, row.Index).Value & "_" & Format(DateTimePicker1.Value, "dd-MM-yyyy") & "_" & IIf(DataGridView1.Item(4, row.Index).Value = "0000-00-00", "Sin Caducidad", Replace(Split((DataGridView1.Item(4, row.Index).Value), " ")(0), "/", "-")) & "_" & DataGridView1.Item(9, row.Index).Value & ".pdf" 'Actualizamos el nombre del archivo a subir para que se corresponda con el nombre de fichero que tiene la plataforma COMPONENTE DNI_SF + SIGLAS_CURSO + SIGLAS_CLIENTE + FECHA REALIZACION


                    ' An employee without a dni_sf gets "Error", which Button1_Click skips.
                    If (IsDBNull(tbl.Rows(recorrido).Item(1)) OrElse tbl.Rows(recorrido).Item(1) = "") Then
                        DataGridView1.Item(2, row.Index).Value = "Error"

                    Else
                        DataGridView1.Item(2, row.Index).Value = "Correcto"
                    End If
                End If

            Next
        Next recorrido

        ' Closes the connection that Button2_Click reopened.
        cnx.cerrarConexion()
    End Sub


    ''' <summary>
    ''' Shows the selected course's id, initials, delegation and client in the text boxes, using
    ''' "Común" for a missing or 'Comun' delegation or client. It also clears the grid, so changing
    ''' the course discards any rows already loaded.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        Dim siglas_curso As String
        Dim delegacion As String
        Dim cliente As String
        ' Load detaches this handler while binding, so it runs only once the list is bound and
        ' SelectedValue holds an id that converts to Integer.
        Dim id_curso As Integer = ComboBox1.SelectedValue
        DataGridView1.Rows.Clear()
        '---------------

        If Not cnx.isOpen Then
            cnx.abrirConexion()
        End If

        Dim sql = "SELECT
        c.siglas,
        IF(ISNULL(v.int_dias),'Sin Caducidad', v.int_dias) as Vigencia,
        IF(ISNULL(d.cod_delegacion), 'Comun', d.cod_delegacion) as Delegacion,
        IF(ISNULL(cl.siglas),'Comun',cl.siglas)	as Cliente
        FROM
        	cursos as c
        LEFT JOIN delegaciones as d ON d.id_delegacion=c.id_delegacion
        LEFT JOIN clientes as cl ON cl.id_cliente=c.id_cliente
        LEFT JOIN periodos_validez as v ON v.id_periodo_validez=c.id_periodo_validez
        	WHERE c.id_curso = " + id_curso.ToString

        lect = cnx.consulta(sql)
        While lect.Read
            delegacion = IIf(IsDBNull(lect.Item("Delegacion")), "Común", IIf(lect.Item("Delegacion") = "Comun", "Común", lect.Item("Delegacion")))
            cliente = IIf(IsDBNull(lect.Item("Cliente")), "Común", IIf(lect.Item("Cliente") = "Comun", "Común", lect.Item("Cliente")))
            siglas_curso = IIf(IsDBNull(lect.Item("siglas")), "", lect.Item("siglas"))
        End While
        lect.Close()
        ' The connection is closed here, so a caller such as Button2_Click must reopen it before
        ' its next query.
        cnx.cerrarConexion()


        ' If the query returned no row, the variables stay Nothing and the text boxes are left
        ' empty.
        TextBox2.Text = id_curso
        TextBox3.Text = siglas_curso
        TextBox4.Text = delegacion
        TextBox5.Text = cliente

    End Sub
End Class
