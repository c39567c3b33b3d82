' Holds one MySQL connection built from the "conexion" application setting, plus a transaction
' that every command created here joins when set. consulta opens the connection on demand, while
' manipuladorDatos and ultimo_id need it already open.
Imports MySql.Data.MySqlClient

Public Class Conexion
    Public conexion As New MySqlConnection(ConfigurationManager.AppSettings("conexion"))
    Public mytrans As MySqlTransaction

    Public Sub abrirConexion()
        conexion.Open()
    End Sub

    Public Sub cerrarConexion()
        conexion.Close()
        mytrans = Nothing
    End Sub

    Public Function isOpen() As Boolean
        Return conexion.State = ConnectionState.Open
    End Function

    Public Function consulta(sql As String) As MySqlDataReader
        If Not isOpen() Then
            abrirConexion()
        End If
        Return New MySqlCommand(sql, conexion, mytrans).ExecuteReader()
    End Function

    Public Sub manipuladorDatos(sql As String)
        Call New MySqlCommand(sql, conexion, mytrans).ExecuteNonQuery()
    End Sub

    Public Function ultimo_id(tabla As String) As Long
        ' LAST_INSERT_ID is kept per connection, so this must run on the same connection that did
        ' the insert.
        Return New MySqlCommand("SELECT LAST_INSERT_ID()", conexion, mytrans).ExecuteScalar()
    End Function
End Class
