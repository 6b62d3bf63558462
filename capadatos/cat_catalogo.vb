Namespace samm_datos
    ''' <summary>
    ''' Reads one cat_catalogo row by id into a read-only name and inventory code. When no row has
    ''' that id, the constructor returns early and both stay empty.
    ''' </summary>
    Public Class cat_catalogo
        Public ReadOnly Property a_str_catalogo As String = ""
        Public ReadOnly Property a_str_codigoInventario As String = ""

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_idUsuario As Integer)
            Dim p_dtr As DataRow = tablas.f_dtr_registro("cat_catalogo", p_int_id)
            If p_dtr Is Nothing Then Return
            a_str_catalogo = p_dtr("catalogo")
            a_str_codigoInventario = p_dtr("codigoInventario")
        End Sub
    End Class
End Namespace
