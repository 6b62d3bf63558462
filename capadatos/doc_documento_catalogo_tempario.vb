Namespace samm_datos
    ''' <summary>
    ''' Lists doc_documento_catalogo_tempario rows. Every eid reads the same table, because the eid
    ''' is not passed to the query.
    ''' </summary>
    Public Class doc_documento_catalogo_tempario
        Public Shared Function f_dttdoc_documento_catalogo_temparios(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_eid As String) As DataTable
            Return tablas.f_dtt_listar("doc_documento_catalogo_tempario", p_str_filtro, p_str_orden, p_str_campos)
        End Function
    End Class
End Namespace
