Public Class Aplicacion
    ''' <summary>
    ''' The stored value of a general parameter of that group, or "" when there is none.
    ''' </summary>
    Public Shared Function f_str_parametroGeneral(ByVal p_str_parametro As String, ByVal p_str_grupo As String, ByVal p_str_eid As String) As String
        Dim p_dtt As DataTable = tablas.f_dtt_consultar("SELECT valor FROM app_parametroGeneral WHERE parametro=@p0 AND grupo=@p1", p_str_parametro, p_str_grupo)
        Return If(p_dtt.Rows.Count > 0, p_dtt.Rows(0)("valor").ToString, "")
    End Function
End Class
