''' <summary>
''' Joins the library as the report viewer page does: the report and a rep_campoReporte for
''' each filter, read from the database of stubs/basedatos.sh.
''' </summary>
Module Apoyo
    ''' <summary>
    ''' Filters given as "campo=valor", each from the report's field of that name.
    ''' </summary>
    Function f_objV_filtros(ByVal p_int_idReporte As Integer, ByVal ParamArray p_strV_filtros() As String) As ArrayList
        Dim p_objV As New ArrayList
        For Each p_str_filtro As String In p_strV_filtros
            Dim p_strV() As String = p_str_filtro.Split("="c)
            Dim p_dtt As DataTable = tablas.f_dtt_consultar("SELECT id FROM rep_campoReporte WHERE id_reporte=@p0 AND campoReporte=@p1", p_int_idReporte, p_strV(0))
            Dim p_obj_campo As New rep_campoReporte(p_dtt.Rows(0)("id"), 1)
            p_obj_campo.setA_str_valor(p_strV(1))
            p_objV.Add(p_obj_campo)
        Next
        Return p_objV
    End Function

    Function f_obj_info(ByVal p_int_idReporte As Integer, ByVal ParamArray p_strV_filtros() As String) As InfoReporteLocal
        Return New InfoReporteLocal(New rep_reporte(p_int_idReporte, 1), f_objV_filtros(p_int_idReporte, p_strV_filtros))
    End Function

    ''' <summary>
    ''' The data sources of the report, by table name.
    ''' </summary>
    Function f_dic_fuentes(ByVal p_obj_info As InfoReporteLocal, Optional ByVal p_int_idUsuario As Integer = 1) As Dictionary(Of String, DataTable)
        Return p_obj_info.f_dttV_dataSources(p_int_idUsuario).ToDictionary(Function(t) t.TableName)
    End Function

    Function f_objV_columna(ByVal p_dtt As DataTable, ByVal p_str_columna As String) As Object()
        Return (From p_dtr As DataRow In p_dtt.Rows Select p_obj = p_dtr(p_str_columna)).ToArray
    End Function
End Module
