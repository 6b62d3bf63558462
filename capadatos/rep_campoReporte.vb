Namespace samm_datos
    ''' <summary>
    ''' One filter field of a report. Its name and parametroTotal flag come from the row read by id,
    ''' while the user's value lives only in memory and is set and read through the accessor pair.
    ''' </summary>
    Public Class rep_campoReporte
        ''' <summary>
        ''' Starts as an empty string, so a field whose value was never set still sends "" as its
        ''' procedure parameter.
        ''' </summary>
        Private m_str_valor As String = ""

        Public ReadOnly Property a_str_campoReporte As String = ""
        Public ReadOnly Property a_bol_parametroTotal As Boolean

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_idUsuario As Integer)
            Dim p_dtr As DataRow = tablas.f_dtr_registro("rep_campoReporte", p_int_id)
            If p_dtr Is Nothing Then Return
            a_str_campoReporte = p_dtr("campoReporte")
            a_bol_parametroTotal = p_dtr("parametroTotal")
        End Sub

        ''' <summary>
        ''' The value the user typed for this field.
        ''' </summary>
        Public Function getA_str_valor() As String
            Return m_str_valor
        End Function

        Public Sub setA_str_valor(ByVal p_str_valor As String)
            m_str_valor = p_str_valor
        End Sub

        Public Shared Function f_dttrep_campoReportes(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_eid As String) As DataTable
            Return tablas.f_dtt_listar("rep_campoReporte", p_str_filtro, p_str_orden, p_str_campos)
        End Function
    End Class
End Namespace
