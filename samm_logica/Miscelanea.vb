''' <summary>
''' Static helpers over plain values and DataTables: a numeric test, joining one column's values
''' into a delimited string, and checking whether a type is DBNull.
''' </summary>
Public Class Miscelanea
    Public Shared Function EsNumero(ByVal p_obj_valor As Object) As Boolean
        Return IsNumeric(p_obj_valor)
    End Function

    ''' <summary>
    ''' The column's values joined by the separator, e.g. "1,2,3".
    ''' </summary>
    Public Shared Function f_str_campoToComas(ByVal p_dtt As DataTable, ByVal p_str_campo As String, ByVal p_str_separador As String) As String
        ' ToString turns a DBNull cell into an empty string, so a result like "1,,3" can occur. An
        ' empty table yields "".
        Return String.Join(p_str_separador, From p_dtr As DataRow In p_dtt.Rows Select p_str_valor = p_dtr(p_str_campo).ToString)
    End Function

    Public Shared Function f_bol_esDBNULL(ByVal p_obj_tipo As Type) As Boolean
        Return p_obj_tipo Is GetType(DBNull)
    End Function
End Class
