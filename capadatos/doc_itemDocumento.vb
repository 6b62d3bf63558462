Namespace samm_datos
    ''' <summary>
    ''' Reads a document item's planned quantity by id. With no matching row it keeps the Double
    ''' default of 0.
    ''' </summary>
    Public Class doc_itemDocumento
        Public ReadOnly Property a_dbl_cantidadPlaneado As Double

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_idUsuario As Integer)
            Dim p_dtr As DataRow = tablas.f_dtr_registro("doc_itemDocumento", p_int_id)
            If p_dtr IsNot Nothing Then a_dbl_cantidadPlaneado = p_dtr("cantidadPlaneado")
        End Sub
    End Class
End Namespace
