Namespace samm_datos
    ''' <summary>
    ''' Reads one subcatalogue name by id, which stays empty when the id has no row, and lists the
    ''' table's rows on request.
    ''' </summary>
    Public Class cat_subtipoCatalogo
        Public ReadOnly Property a_str_subtipoCatalogo As String = ""

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_idUsuario As Integer)
            Dim p_dtr As DataRow = tablas.f_dtr_registro("cat_subtipoCatalogo", p_int_id)
            If p_dtr IsNot Nothing Then a_str_subtipoCatalogo = p_dtr("subtipoCatalogo")
        End Sub

        ''' <summary>
        ''' The filter, order and field list are pasted into the SQL as given. The eid is not part
        ''' of the query.
        ''' </summary>
        Public Shared Function f_dttcat_subtipoCatalogos(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_eid As String) As DataTable
            Return tablas.f_dtt_listar("cat_subtipoCatalogo", p_str_filtro, p_str_orden, p_str_campos)
        End Function
    End Class
End Namespace
