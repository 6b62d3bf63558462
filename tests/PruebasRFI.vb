''' <summary>
''' Jobs 1 to 8: RFI on the example's data (examples/ejemplo/datos.sql).
''' </summary>
Public Class PruebasRFI
    <Fact>
    Sub IdentidadDelReporte()
        ' Report 3 is the quote.
        Dim p_obj As New RFI(3, 1)
        ' The title and the code are read separately and differ here only in case.
        Assert.Equal("Cotizacion", p_obj.f_str_tituloReporte)
        Assert.Equal("cotizacion", p_obj.f_str_codigoReporte)
    End Sub

    <Fact>
    Sub IdReportePorCodigoDeRdl()
        ' Looks up the report id by its rdlc code: orden_trabajo is report 4.
        Assert.Equal(4, RFI.f_int_idReporteXRDL("orden_trabajo", "01"))
        ' An unknown code gives 0 rather than an error.
        Assert.Equal(0, RFI.f_int_idReporteXRDL("no_existe", "01"))
        ' A quote is doubled, so it is looked up as text and not run as SQL.
        Assert.Equal(0, RFI.f_int_idReporteXRDL("x' or '1'='1", "01"))
    End Sub

    <Fact>
    Sub PermisoExportarExcel()
        ' Permission is per profile and table pair: profile 1 may export doc_documento but not
        ' ot_ordenTrabajo.
        Assert.True(RFI.f_bol_permisoExportarExcel(1, "doc_documento", "01"))
        Assert.False(RFI.f_bol_permisoExportarExcel(1, "ot_ordenTrabajo", "01"))
        ' Profile 2 may export ot_ordenTrabajo, while profile 3 may not export doc_documento.
        Assert.True(RFI.f_bol_permisoExportarExcel(2, "ot_ordenTrabajo", "01"))
        Assert.False(RFI.f_bol_permisoExportarExcel(3, "doc_documento", "01"))
    End Sub

    <Fact>
    Sub TipoYUnidadDelIndicador()
        ' Indicator report 7 uses template type 2 and the unit "%".
        Assert.Equal(2, RFI.f_int_tipoPlantilla(7, "01"))
        Assert.Equal("%", RFI.f_str_unidadIndicador(7, "01"))
        ' Report 8 uses template type 3.
        Assert.Equal(3, RFI.f_int_tipoPlantilla(8, "01"))
        ' Factor report 1 has no indicator, so its type is 0 and its unit "".
        Assert.Equal(0, RFI.f_int_tipoPlantilla(1, "01"))
        Assert.Equal("", RFI.f_str_unidadIndicador(1, "01"))
    End Sub

    <Fact>
    Sub SeriesTipo1ConTotalEscalaEjeYYDecimales()
        ' tituloY goes in as "1" by reference and comes back as the divisor when values are
        ' scaled.
        Dim p_str_tituloY As String = "1"
        ' The fourth argument is the number of series kept; with 2, the other test gives two named
        ' series plus Otros.
        Dim p_dtt As DataTable = RFI.f_dtt_establecerSeries(6, f_objV_filtros(6, "anio=2026"), "", 5, p_str_tituloY, "01")
        ' The smallest cost, 412345, sets the divisor to 1000; decimalesFloat is 1.
        Assert.Equal("1000", p_str_tituloY)
        ' Report 6 gives six series rows for 2026.
        Assert.Equal(6, p_dtt.Rows.Count)
        ' The total is already divided by 1000, so 14412.3 stands for 14,412,300.
        Assert.Equal(14412.3, CDbl(p_dtt.Rows(0)("total")))
        ' The second row's total is DBNull, so the total is not repeated on it.
        Assert.True(IsDBNull(p_dtt.Rows(1)("total")))
        ' Select finds the April row of Generador 2.
        Dim p_dtr As DataRow = p_dtt.Select("serie1='Generador 2' and periodo='2026-04'")(0)
        ' 412345 / 1000 = 412.345, which shows as 412.3 with one decimal.
        Assert.Equal(412.3, CDbl(p_dtr("valor")))
        ' valores holds the same scaled figure as valor.
        Assert.Equal(412.3, CDbl(p_dtr("valores")))
    End Sub

    <Fact>
    Sub SeriesTipo2TopConOtrosYPorcentajes()
        ' No value exceeds 1000 here, so the title is expected to stay "1".
        Dim p_str_tituloY As String = "1"
        ' The "columnas" template with a top of 2 keeps Preventivo and Correctivo and merges the
        ' rest into Otros.
        Dim p_dtt As DataTable = RFI.f_dtt_establecerSeries(7, f_objV_filtros(7, "anio=2026"), "columnas", 2, p_str_tituloY, "01")
        Assert.Equal({"Preventivo", "Correctivo", "Otros"}, f_objV_columna(p_dtt, "serie1"))
        ' Values are 3, 2 and 2 in that order.
        Assert.Equal({3.0, 2.0, 2.0}, f_objV_columna(p_dtt, "valor").Select(Function(v) CDbl(v)))
        ' Otros is 2 of 7, so 200/7 ≈ 28.571 %, checked to 6 decimals.
        Assert.Equal(200.0 / 7, CDbl(p_dtt.Rows(2)("porcentaje")), 6)
        ' The total 3 + 2 + 2 = 7 sits on the first row.
        Assert.Equal(7.0, CDbl(p_dtt.Rows(0)("total")))
        ' No value above 1000: the axis keeps its title.
        Assert.Equal("1", p_str_tituloY)
    End Sub

    <Fact>
    Sub SeriesTipo2EnTiempoCortaLasSeriesFueraDelTop()
        ' With the "lineas" template no Otros row is made; series outside the top are dropped
        ' instead.
        Dim p_dtt As DataTable = RFI.f_dtt_establecerSeries(7, f_objV_filtros(7, "anio=2026"), "lineas", 2, "1", "01")
        ' Correctivo appears in two rows and Preventivo in one.
        Assert.Equal({"Correctivo", "Preventivo", "Correctivo"}, f_objV_columna(p_dtt, "serie1"))
    End Sub

    <Fact>
    Sub SeriesTipo3YTipo1SinTablaDeTotal()
        ' Report 8 (template type 3) gives the values 5.5 and 7.5.
        Dim p_dtt As DataTable = RFI.f_dtt_establecerSeries(8, f_objV_filtros(8, "anio=2026"), "", 5, "1", "01")
        Assert.Equal({5.5, 7.5}, f_objV_columna(p_dtt, "valor").Select(Function(v) CDbl(v)))
        ' Report 9 gives 3 rows and builds no total column.
        p_dtt = RFI.f_dtt_establecerSeries(9, f_objV_filtros(9, "anio=2026"), "", 5, "1", "01")
        Assert.Equal(3, p_dtt.Rows.Count)
        ' Without a total table, no total column is added.
        Assert.False(p_dtt.Columns.Contains("total"))
    End Sub

    <Fact>
    Sub SeriesDeUnReporteSinCodigo()
        ' Report 10 has no code, so instead of an exception it returns one row with serie1
        ' "#Error" and valor "0".
        Dim p_dtt As DataTable = RFI.f_dtt_establecerSeries(10, New ArrayList, "", 5, "1", "01")
        Assert.Equal("#Error", CStr(p_dtt.Rows(0)("serie1")))
        Assert.Equal("0", CStr(p_dtt.Rows(0)("valor")))
    End Sub

    <Fact>
    Sub OrigenConCodigoDesconocidoQuedaIgual()
        ' An unknown source code returns the very same table instance.
        Dim p_dtt As New DataTable
        ' Assert.Same checks identity, so no copy is made.
        Assert.Same(p_dtt, New RFI(5, 1).f_dtt_obtenerDataSource("rep_ordenesAnio", "otro", p_dtt))
    End Sub

    <Fact>
    Sub SubreportesPorNombreDeTabla()
        ' The subreport split is chosen only by the table's name.
        Dim p_dtt As New DataTable("rep_variablesMedicionXOT")
        p_dtt.Columns.Add("variable")
        For Each p_str As String In {"a", "b", "c", "d"}
            p_dtt.Rows.Add(p_str)
        Next
        ' Variables are spread over 3 columns, so four rows give 0, 1, 2, 0.
        Assert.Equal({"0", "1", "2", "0"}, f_objV_columna(RFI.f_dtt_obtenerSubDataSource(p_dtt), "columna"))
        p_dtt.TableName = "rep_checkListXOT"
        ' A checklist uses 2 columns, so four rows give 0, 1, 0, 1.
        Assert.Equal({"0", "1", "0", "1"}, f_objV_columna(RFI.f_dtt_obtenerSubDataSource(p_dtt), "columna"))
        p_dtt.TableName = "otra"
        ' Any other name returns the input table itself.
        Assert.Same(p_dtt, RFI.f_dtt_obtenerSubDataSource(p_dtt))
        ' No columna column is added to the input in that case.
        Assert.False(p_dtt.Columns.Contains("columna"))
    End Sub

    <Fact>
    Sub ProgramacionSemanalUnaFilaPorCeldaOcupada()
        Dim p_dtt As New DataTable("rep_programacionSemanal")
        For Each p_str As String In {"nombre", "semana", "año", "dia_semana", "prefijo", "documento_numero", "tercero", "tiposervicio", "equipo"}
            p_dtt.Columns.Add(p_str)
        Next
        ' desde_fh and duracion are typed so that start and end times can be computed.
        p_dtt.Columns.Add("desde_fh", GetType(Date))
        p_dtt.Columns.Add("duracion", GetType(Double))
        Dim p_dat As New Date(2026, 3, 2, 8, 0, 0)
        ' Ana has two Monday jobs at the same time and one on Tuesday, and Luis one on Monday.
        p_dtt.Rows.Add("Ana", 10, 2026, 1, "OT", 101, "Tecnicos SA", "Preventivo", "Compresor 1", p_dat, 1.5)
        p_dtt.Rows.Add("Ana", 10, 2026, 1, "OT", 102, "Tecnicos SA", "Correctivo", "Generador 2", p_dat, 1)
        p_dtt.Rows.Add("Ana", 10, 2026, 2, "OT", 103, "Tecnicos SA", "Preventivo", "Bomba 3", p_dat.AddDays(1), 2)
        p_dtt.Rows.Add("Luis", 10, 2026, 1, "OT", 104, "Servicios XY", "Preventivo", "Bomba 3", p_dat, 1)
        ' Each cell holds one job, so a person gets as many rows as their busiest day needs.
        Dim p_dtt_semana As DataTable = RFI.f_dtt_obtenerSubDataSource(p_dtt)
        ' Ana's two Monday jobs need two rows, and her Tuesday job shares the first row. Luis gets
        ' his own row.
        Assert.Equal({"Ana", "Ana", "Luis"}, f_objV_columna(p_dtt_semana, "nombre"))
        ' semana is the week and the year joined by a dash.
        Assert.Equal("10-2026", CStr(p_dtt_semana.Rows(0)("semana")))
        ' A cell is prefix-number, date, start-end, tercero, service type and equipment, joined by
        ' '%'. The end is the start plus duracion hours: 08:00 + 1.5 h = 09:30.
        Assert.Equal("OT-101%02/03/2026%08:00-09:30%Tecnicos SA%Preventivo%Compresor 1", CStr(p_dtt_semana.Rows(0)("lunes")))
        ' One hour from 08:00 gives 09:00.
        Assert.Equal("OT-102%02/03/2026%08:00-09:00%Tecnicos SA%Correctivo%Generador 2", CStr(p_dtt_semana.Rows(1)("lunes")))
        ' 2 hours on 03/03 gives 08:00-10:00.
        Assert.StartsWith("OT-103%03/03/2026%08:00-10:00", CStr(p_dtt_semana.Rows(0)("martes")))
        ' A free cell holds "", not DBNull.
        Assert.Equal("", CStr(p_dtt_semana.Rows(1)("martes")))
    End Sub

    <Fact>
    Sub ProgramacionAnualPorSucursalYEquipo()
        ' The annual table comes from formato report 5 with only the year filter.
        Dim p_dtt As DataTable = f_dic_fuentes(f_obj_info(5, "anio=2026"))("origen1|f_dtt_crearTablaProgramacionAnual")
        Dim p_obj_rfi As New RFI(5, 1)
        ' Regroups the annual table by branch, with one column per number.
        Dim p_dtt_sucursal As DataTable = p_obj_rfi.f_dtt_crearTablaProgramacionAnualSucursal(p_dtt, 3)
        ' The branches are expected in this order, Quito first.
        Assert.Equal({"Quito", "Guayaquil"}, f_objV_columna(p_dtt_sucursal, "sucursal"))
        ' Column counts are strings: Quito has 3 in column 2, Guayaquil none.
        Assert.Equal({"3", "0"}, f_objV_columna(p_dtt_sucursal, "2"))
        ' Column 5 counts 1 for Guayaquil only.
        Assert.Equal({"0", "1"}, f_objV_columna(p_dtt_sucursal, "5"))
        ' Regroups the same table by equipment.
        Dim p_dtt_equipo As DataTable = p_obj_rfi.f_dtt_crearTablaProgramacionAnualEquipo(p_dtt, 4)
        Assert.Equal({"Compresor 1", "Generador 2", "Bomba 3"}, f_objV_columna(p_dtt_equipo, "equipo"))
        ' Column 10 counts one job for Compresor 1.
        Assert.Equal({"1", "0", "0"}, f_objV_columna(p_dtt_equipo, "10"))
        ' Column 22 counts one job for Bomba 3.
        Assert.Equal({"0", "0", "1"}, f_objV_columna(p_dtt_equipo, "22"))
    End Sub
End Class
