Imports reportes.samm_web

''' <summary>
''' Does what the report viewer page does: from a report id and filters given as campo=valor,
''' it loads the report, fills a rep_campoReporte for each filter and prints what
''' InfoReporteLocal says of it and the tables it builds.
''' </summary>
Module Programa
    Function Main(ByVal p_strV_argumentos() As String) As Integer
        ' With no arguments it prints the usage and returns exit code 2 before any database read.
        If p_strV_argumentos.Length = 0 Then
            Console.Error.WriteLine("uso: ejemplo idReporte [campo=valor ...]")
            Return 2
        End If
        ' The first argument must parse as an integer, or CInt throws. An id with no row leaves
        ' a_int_id at 0, so the field query below asks for id_reporte=0.
        Dim p_obj_reporte As New rep_reporte(CInt(p_strV_argumentos(0)), 1)
        ' Only the id and name of this report's fields are fetched, ordered by id, so that
        ' argument names can be matched against them.
        Dim p_dtt_campos As DataTable = rep_campoReporte.f_dttrep_campoReportes("id_reporte=" & p_obj_reporte.a_int_id, "id", "id,campoReporte", p_obj_reporte.f_str_getEid)
        Dim p_objV_filtros As New ArrayList
        For Each p_str_filtro As String In p_strV_argumentos.Skip(1)
            ' The limit of 2 keeps any further '=' in the value, so "nota=a=b" gives the value
            ' "a=b". An argument without '=' has one part and throws only if its name matches a
            ' field.
            Dim p_strV_partes() As String = p_str_filtro.Split("="c, 2)
            ' Every field bearing the name gets its own filter object with the value. An argument
            ' that names no field is silently ignored.
            For Each p_dtr_campo As DataRow In p_dtt_campos.Rows
                If p_dtr_campo("campoReporte") = p_strV_partes(0) Then
                    Dim p_obj_campoReporte As New rep_campoReporte(p_dtr_campo("id"), 1)
                    p_obj_campoReporte.setA_str_valor(p_strV_partes(1))
                    p_objV_filtros.Add(p_obj_campoReporte)
                End If
            Next
        Next

        Dim p_obj_info As New InfoReporteLocal(p_obj_reporte, p_objV_filtros)
        ' Set before a_str_pathRdl is read, since the rdlc path is built under this physical path.
        p_obj_info.a_str_pathFisico = Environment.CurrentDirectory
        Console.WriteLine("tipo: " & p_obj_info.a_enu_tipoReporte.ToString)
        Console.WriteLine("titulo: " & p_obj_info.a_str_tituloReporte)
        Console.WriteLine("rdlc: " & p_obj_info.a_str_pathRdl)
        Console.WriteLine("archivo: " & p_obj_info.a_str_nombreReporte)
        Console.WriteLine("opciones: " & p_obj_info.a_str_opcionesDefecto)
        ' User id 1 is handed to the source procedures. Each table prints its column names, then
        ' one line per row.
        For Each p_dtt As DataTable In p_obj_info.f_dttV_dataSources(1)
            Console.WriteLine("== " & p_dtt.TableName)
            Console.WriteLine(String.Join(" | ", From p_dtc As DataColumn In p_dtt.Columns Select p_dtc.ColumnName))
            For Each p_dtr As DataRow In p_dtt.Rows
                Console.WriteLine(String.Join(" | ", p_dtr.ItemArray))
            Next
        Next
        ' Printed after the tables: a failing source stops the loading, and its message is kept
        ' here instead of being thrown.
        Console.WriteLine("errores: " & p_obj_info.a_str_errorEjecucionOrigenes)
        Return 0
    End Function
End Module
