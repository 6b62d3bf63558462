Namespace samm_datos
    ''' <summary>
    ''' Static list access to cat_detalleTempario, with caller-written SQL for the filter, order and
    ''' fields. The eid argument never reaches the query.
    ''' </summary>
    Public Class cat_detalleTempario
        Public Shared Function f_dttcat_detalleTemparios(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_eid As String) As DataTable
            Return tablas.f_dtt_listar("cat_detalleTempario", p_str_filtro, p_str_orden, p_str_campos)
        End Function
    End Class
End Namespace
