Imports MySqlConnector

Namespace samm_datos
    Public Class rep_reporte
        Public ReadOnly Property a_int_id As Integer
        Public ReadOnly Property a_str_reporte As String = ""
        Public ReadOnly Property a_str_reporte_codigo As String = ""
        Public ReadOnly Property a_bol_esFormato As Boolean

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_idUsuario As Integer)
            Dim p_dtr As DataRow = tablas.f_dtr_registro("rep_reporte", p_int_id)
            If p_dtr Is Nothing Then Return
            a_int_id = p_dtr("id")
            a_str_reporte = p_dtr("reporte")
            a_str_reporte_codigo = p_dtr("reporte_codigo")
            a_bol_esFormato = p_dtr("esFormato")
        End Sub

        ''' <summary>
        ''' The company the row was read for.
        ''' </summary>
        Public Function f_str_getEid() As String
            Return "01"
        End Function

        Public Shared Function f_dttrep_reportes(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_eid As String) As DataTable
            Return tablas.f_dtt_listar("rep_reporte", p_str_filtro, p_str_orden, p_str_campos)
        End Function

        ''' <summary>
        ''' A call of the stored procedure, with each filter as a parameter named after its field
        ''' holding the value the user typed.
        ''' </summary>
        Private Shared Function f_obj_comandoOrigen(ByVal p_str_procedimiento As String, ByVal p_objV_filtros As ArrayList) As MySqlCommand
            Dim p_obj_comando As New MySqlCommand(p_str_procedimiento)
            p_obj_comando.CommandType = CommandType.StoredProcedure
            For Each p_obj_campoReporte As rep_campoReporte In p_objV_filtros
                p_obj_comando.Parameters.AddWithValue("@" & p_obj_campoReporte.a_str_campoReporte, p_obj_campoReporte.getA_str_valor)
            Next
            Return p_obj_comando
        End Function

        ''' <summary>
        ''' Runs the report's source procedure, with the filters and the user id, into a new table.
        ''' Returns "" or the error's message.
        ''' </summary>
        Public Shared Function f_str_ejecutarOrigen(ByRef p_dtt As DataTable, ByVal p_str_origenDato As String, ByVal p_objV_filtros As ArrayList, ByVal p_int_duracion As Integer, ByVal p_str_eid As String, ByVal p_int_idUsuario As Integer) As String
            Dim p_obj_comando As MySqlCommand = f_obj_comandoOrigen(p_str_origenDato, p_objV_filtros)
            p_obj_comando.Parameters.AddWithValue("@id_usuario", p_int_idUsuario)
            p_obj_comando.CommandTimeout = p_int_duracion
            Try
                p_dtt = tablas.f_dtt_ejecutar(p_obj_comando)
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Runs the count procedure named after the indicator report's code and returns all its
        ''' result sets.
        ''' </summary>
        Public Shared Function f_dttReportes_conteo(ByVal p_str_codigo As String, ByVal p_objV_filtros As ArrayList, ByVal p_str_eid As String) As DataTableCollection
            Return tablas.f_dts_ejecutar(f_obj_comandoOrigen(p_str_codigo, p_objV_filtros)).Tables
        End Function
    End Class
End Namespace
