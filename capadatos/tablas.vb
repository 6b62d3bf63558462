Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace samm_datos
    ''' <summary>
    ''' Runs the data layer's SQL against the database of stubs/basedatos.sh. There is one
    ''' database, which every eid reads.
    ''' </summary>
    Public Class tablas
        ''' <summary>
        ''' The socket of stubs/basedatos.sh, unless the variable SAMM_CONEXION gives another
        ''' connection string.
        ''' </summary>
        Public Shared ReadOnly Property a_str_conexion() As String
            Get
                Dim p_str_conexion As String = Environment.GetEnvironmentVariable("SAMM_CONEXION")
                If String.IsNullOrEmpty(p_str_conexion) Then
                    p_str_conexion = "Server=/tmp/samm_basedatos/mysqld.sock;Protocol=Unix;Database=samm;User ID=samm;Password=samm"
                End If
                Return p_str_conexion
            End Get
        End Property

        ''' <summary>
        ''' Runs the command and returns all its result sets.
        ''' </summary>
        Friend Shared Function f_dts_ejecutar(ByVal p_obj_comando As MySqlCommand) As DataSet
            Dim p_dts As New DataSet
            Using p_obj_conexion As New MySqlConnection(a_str_conexion)
                p_obj_comando.Connection = p_obj_conexion
                Using p_obj_adaptador As New MySqlDataAdapter(p_obj_comando)
                    p_obj_adaptador.Fill(p_dts)
                End Using
            End Using
            Return p_dts
        End Function

        ''' <summary>
        ''' Runs the SQL with each value bound as @p0, @p1 and so on, and returns its first result.
        ''' </summary>
        Public Shared Function f_dtt_consultar(ByVal p_str_sql As String, ByVal ParamArray p_objV_valores() As Object) As DataTable
            Dim p_obj_comando As New MySqlCommand(p_str_sql)
            For i As Integer = 0 To p_objV_valores.Length - 1
                p_obj_comando.Parameters.AddWithValue("@p" & i, p_objV_valores(i))
            Next
            Return f_dtt_ejecutar(p_obj_comando)
        End Function

        ''' <summary>
        ''' Runs the command and returns its first result (an empty table when it has none).
        ''' </summary>
        Friend Shared Function f_dtt_ejecutar(ByVal p_obj_comando As MySqlCommand) As DataTable
            Dim p_dts As DataSet = f_dts_ejecutar(p_obj_comando)
            Return If(p_dts.Tables.Count > 0, p_dts.Tables(0), New DataTable)
        End Function

        ''' <summary>
        ''' SELECT campos FROM tabla WHERE filtro ORDER BY orden, leaving out an empty clause. The
        ''' filter, order and fields are the caller's SQL and go in as they are.
        ''' </summary>
        Public Shared Function f_dtt_listar(ByVal p_str_tabla As String, ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String) As DataTable
            Dim p_str_sql As String = "SELECT " & p_str_campos & " FROM " & p_str_tabla
            If p_str_filtro <> "" Then p_str_sql &= " WHERE " & p_str_filtro
            If p_str_orden <> "" Then p_str_sql &= " ORDER BY " & p_str_orden
            Return f_dtt_consultar(p_str_sql)
        End Function

        ''' <summary>
        ''' The row of the table with that id, or Nothing when there is none.
        ''' </summary>
        Friend Shared Function f_dtr_registro(ByVal p_str_tabla As String, ByVal p_int_id As Integer) As DataRow
            Dim p_dtt As DataTable = f_dtt_consultar("SELECT * FROM " & p_str_tabla & " WHERE id=@p0", p_int_id)
            Return If(p_dtt.Rows.Count > 0, p_dtt.Rows(0), Nothing)
        End Function

        ''' <summary>
        ''' Runs a command and returns its first result. The application sends SQL Server's
        ''' "exec name a,b"; MariaDB, which stands in for it here, knows only "CALL name(a,b)",
        ''' so the one is turned into the other.
        ''' </summary>
        Public Shared Function f_dtt_ejecutarcomando(ByVal p_str_sql As String) As DataTable
            Return f_dtt_consultar(Regex.Replace(p_str_sql, "^\s*exec\s+(\S+)\s*(.*?)\s*$", "CALL $1($2)", RegexOptions.IgnoreCase Or RegexOptions.Singleline))
        End Function
    End Class
End Namespace
