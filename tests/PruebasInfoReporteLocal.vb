''' <summary>
''' Jobs 9 to 13, and job 6 through them: InfoReporteLocal as the viewer page creates it.
''' </summary>
Public Class PruebasInfoReporteLocal
    <Fact>
    Sub InfoDelReporte()
        ' Report 7 with the year filter is expected to resolve as an indicador whose indicator id
        ' is 2.
        Dim p_obj As InfoReporteLocal = f_obj_info(7, "anio=2026")
        Assert.Equal(enu_tipoReporte.indicador, p_obj.a_enu_tipoReporte)
        Assert.Equal(2, p_obj.a_int_idIndicador)
        Assert.Equal("Ordenes por Tipo", p_obj.a_str_tituloReporte)
        ' Factor report 1 has no indicator, so its indicator id stays at the default 0.
        Assert.Equal(enu_tipoReporte.factor, f_obj_info(1).a_enu_tipoReporte)
        Assert.Equal(0, f_obj_info(1).a_int_idIndicador)
    End Sub

    <Fact>
    Sub TipoIndicadorAntesQueTareaAntesQueFormato()
        ' Report 91 is a formato whose code is "tarea"; with an indicator row it is an indicador.
        tablas.f_dtt_consultar("INSERT INTO rep_reporte VALUES (@p0, @p1, @p2, 1)", 91, "Tarea en formato", "tarea")
        ' The Finally block removes both inserted rows even when an assertion fails, so report 91
        ' does not leak into other tests.
        Try
            ' Report 91 has esFormato=1 and code "tarea", yet it is expected to be tarea, so the
            ' code is checked before the formato flag.
            Assert.Equal(enu_tipoReporte.tarea, f_obj_info(91).a_enu_tipoReporte)
            ' An indicator row pointing at report 91 (id and id_reporte both 91) makes indicador
            ' win over tarea.
            tablas.f_dtt_consultar("INSERT INTO rep_indicador (id, id_reporte, indicador_codigo) VALUES (@p0, @p0, @p1)", 91, "1_u")
            Assert.Equal(enu_tipoReporte.indicador, f_obj_info(91).a_enu_tipoReporte)
        Finally
            ' One command holds two statements that share @p0, since both inserted rows used 91 as
            ' their id.
            tablas.f_dtt_consultar("DELETE FROM rep_indicador WHERE id=@p0; DELETE FROM rep_reporte WHERE id=@p0", 91)
        End Try
        ' Report 3 has code cotizacion and no indicator, so it falls through to formato.
        Assert.Equal(enu_tipoReporte.formato, f_obj_info(3, "id=1").a_enu_tipoReporte)
    End Sub

    ''' <summary>
    ''' Three filters go in and two come out. For formato report 5 the first id (5) is dropped, and
    ''' 7 and 2026 remain in their order.
    ''' </summary>
    <Fact>
    Sub FormatoQuitaElIdDeReferencia()
        ' The first of two id filters is dropped in a formato, unless an id is a parametroTotal.
        Assert.Equal({"7", "2026"}, f_obj_info(5, "id=5", "id=7", "anio=2026").a_objV_filtros.Cast(Of rep_campoReporte).Select(Function(c) c.getA_str_valor))
        ' A single id is kept. Only a second id filter makes the first one go.
        Assert.Equal(2, f_obj_info(5, "id=7", "anio=2026").a_objV_filtros.Count)
        ' Report 4 keeps both of its ids and the equipment filter, so three go in and three come
        ' out.
        Assert.Equal(3, f_obj_info(4, "id=1", "id=2", "id_equipo=1").a_objV_filtros.Count)
        ' Formato report 3 with its one id keeps it.
        Assert.Equal(1, f_obj_info(3, "id=1").a_objV_filtros.Count)
        ' Report 2 passes its single dias filter through.
        Assert.Equal(1, f_obj_info(2, "dias=5").a_objV_filtros.Count)
    End Sub

    <Fact>
    Sub RutaDelRdl()
        ' Report 8 is an indicador with no template chosen yet.
        Dim p_obj As InfoReporteLocal = f_obj_info(8, "anio=2026")
        p_obj.a_str_pathFisico = "/web"
        ' The default template file for report 8 is columnas3, placed in the reportes/indicador
        ' folder under the physical path.
        Assert.Equal("/web/reportes/indicador/columnas3.rdlc", p_obj.a_str_pathRdl)
        ' Setting a_str_plantillaIndicador replaces the file name but keeps the indicador folder.
        p_obj.a_str_plantillaIndicador = "barras2"
        Assert.Equal("/web/reportes/indicador/barras2.rdlc", p_obj.a_str_pathRdl)
        p_obj = f_obj_info(6, "anio=2026")
        p_obj.a_str_pathFisico = "/web"
        ' Report 6 defaults to a different template, lineas1.
        Assert.Equal("/web/reportes/indicador/lineas1.rdlc", p_obj.a_str_pathRdl)
        p_obj = f_obj_info(3, "id=1")
        p_obj.a_str_pathFisico = "/web"
        ' A formato report's rdlc sits directly under reportes, named after its code, cotizacion
        ' for report 3.
        Assert.Equal("/web/reportes/cotizacion.rdlc", p_obj.a_str_pathRdl)
    End Sub

    <Fact>
    Sub NombreDelArchivoExportado()
        ' Formato report 3 for document 1 exports under the name COT-2041.
        Assert.Equal("COT-2041", f_obj_info(3, "id=1").a_str_nombreReporte)
        ' The work-order name uses underscores for spaces and ends with the id filter's value, 7.
        Assert.Equal("Orden_de_Trabajo_7", f_obj_info(4, "id=7", "id_equipo=1").a_str_nombreReporte)
        ' The factor report's name has no suffix from its sucursal filter.
        Assert.Equal("Factores_de_Mantenimiento", f_obj_info(1, "sucursal=Quito").a_str_nombreReporte)
    End Sub

    <Fact>
    Sub OpcionesPorDefecto()
        ' Default options are opcion.valor pairs joined by '|'. Report 3 has two of them.
        Assert.Equal("mostrarIva.si|mostrarLogo.no", f_obj_info(3, "id=1").a_str_opcionesDefecto)
        ' A report with no options gives "", not Nothing.
        Assert.Equal("", f_obj_info(1).a_str_opcionesDefecto)
    End Sub

    <Fact>
    Sub FuentesDeFactorYTarea()
        ' Factor report 1 yields two sources named after their procedures. The keys are compared
        ' as an ordered sequence.
        Dim p_dic As Dictionary(Of String, DataTable) = f_dic_fuentes(f_obj_info(1, "sucursal=Quito"))
        Assert.Equal({"rep_factorEquipos", "rep_factorServicios"}, p_dic.Keys)
        ' Rows keep the procedure's order.
        Assert.Equal({"Compresor 1", "Generador 2"}, f_objV_columna(p_dic("rep_factorEquipos"), "equipo"))
        ' User id 42 goes into the procedure's @id_usuario, and each pending-task row echoes it as
        ' usuario.
        p_dic = f_dic_fuentes(f_obj_info(2, "dias=30"), 42)
        ' CLng normalises whatever integer type the column has, so all three rows compare against
        ' Long 42.
        Assert.Equal({42L, 42L, 42L}, f_objV_columna(p_dic("rep_tareasPendientes"), "usuario").Select(Function(v) CLng(v)))
        ' With dias=30 the overdue tasks are expected to be ids 2, 3 and 6.
        Assert.Equal({2, 3, 6}, f_objV_columna(p_dic("rep_tareasVencidas"), "id"))
    End Sub

    <Fact>
    Sub OrigenQueFallaDetieneLaCarga()
        ' dias=-1 makes the second source procedure raise an error.
        Dim p_obj As InfoReporteLocal = f_obj_info(2, "dias=-1")
        ' Only the first table comes back, because loading stops at the failing source. The call
        ' without arguments uses the default user id.
        Assert.Equal({"rep_tareasPendientes"}, p_obj.f_dttV_dataSources().Select(Function(t) t.TableName))
        ' The stored error is the database message followed by " - SP: " and the failing
        ' procedure's name.
        Assert.Equal("dias no puede ser negativo - SP: rep_tareasVencidas", p_obj.a_str_errorEjecucionOrigenes)
    End Sub

    <Fact>
    Sub FuentesDeIndicador()
        ' An indicador report yields two fixed tables, grafico and indicador, instead of tables
        ' named after procedures.
        Dim p_dic As Dictionary(Of String, DataTable) = f_dic_fuentes(f_obj_info(8, "anio=2026"))
        Assert.Equal({"grafico", "indicador"}, p_dic.Keys)
        ' The chart data for the 2026 filter holds two rows.
        Assert.Equal(2, p_dic("grafico").Rows.Count)
        ' The indicador table's first row carries the chart title.
        Assert.Equal("Horas por Mes", CStr(p_dic("indicador").Rows(0)("titulo")))
    End Sub

    <Fact>
    Sub FuentesDeFormatoDeOrdenDeTrabajo()
        ' Formato sources are keyed as origenN, a bar, then the step applied to that source's
        ' table.
        Dim p_dic As Dictionary(Of String, DataTable) = f_dic_fuentes(f_obj_info(4, "id=1", "id_equipo=1"))
        Assert.Equal({"origen1|f_dtt_otEnBlanco", "origen2|s_dividirOrigenDato(3)", "origen3|s_dividirOrigenDato(2)"}, p_dic.Keys)
        ' The header source carries the order id 1 in its id_ column.
        Assert.Equal({1}, f_objV_columna(p_dic("origen1|f_dtt_otEnBlanco"), "id_"))
        ' s_dividirOrigenDato(3) numbers rows cyclically modulo 3, so four rows give 0, 1, 2, 0,
        ' compared as strings.
        Assert.Equal({"0", "1", "2", "0"}, f_objV_columna(p_dic("origen2|s_dividirOrigenDato(3)"), "columna"))
        ' With 2 columns, three rows give 0, 1, 0.
        Assert.Equal({"0", "1", "0"}, f_objV_columna(p_dic("origen3|s_dividirOrigenDato(2)"), "columna"))
        ' An order that does not exist still gives the header one blank row.
        Assert.Equal({-1}, f_objV_columna(f_dic_fuentes(f_obj_info(4, "id=99", "id_equipo=1"))("origen1|f_dtt_otEnBlanco"), "id_"))
    End Sub

    <Fact>
    Sub FuentesDeFormatoDeProgramacion()
        ' Formato report 5 with an id and a year yields four sources, one of them with an empty
        ' step name.
        Dim p_dic As Dictionary(Of String, DataTable) = f_dic_fuentes(f_obj_info(5, "id=7", "anio=2026"))
        ' The month label depends on the current culture, so the expected value is built the same
        ' way: March's name cut to three letters and upper-cased.
        Dim p_str_marzo As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(3).Substring(0, 3).ToUpper
        ' The label is the month, " - ", then the year of the filter.
        Assert.Equal(p_str_marzo & " - 2026", CStr(p_dic("origen1|f_dtt_crearTablaProgramacionAnual").Rows(0)("mes")))
        ' Each week label runs Monday to Sunday as day/month/year. For example, 02/03/2026 is a
        ' Monday and 08/03/2026 the following Sunday.
        Assert.Equal({"02/03/2026 - 08/03/2026", "06/04/2026 - 12/04/2026", "20/04/2026 - 26/04/2026"}, f_objV_columna(p_dic("origen2|f_dtt_programacionSemanal2"), "fechaSemana"))
        Dim p_dtt As DataTable = p_dic("origen3|f_dtt_movimientoEquipo")
        ' Equipo.f_dtt_movimientoEquipo sorts by equipo and then fecha, so each machine's moves
        ' are grouped together.
        Assert.Equal({"Compresor 1", "Compresor 1", "Generador 2", "Generador 2"}, f_objV_columna(p_dtt, "equipo"))
        ' Within each equipo the ubicacion values follow date order.
        Assert.Equal({"Bodega", "Planta", "Taller", "Bodega"}, f_objV_columna(p_dtt, "ubicacion"))
        ' A key with nothing after the bar still appears, holding all 7 rows.
        Assert.Equal(7, p_dic("origen4|").Rows.Count)
    End Sub

    <Fact>
    Sub FuentesDeFormatoDeCotizacion()
        ' Formato report 3 for document 1 builds the quote's sources.
        Dim p_dic As Dictionary(Of String, DataTable) = f_dic_fuentes(f_obj_info(3, "id=1"))
        Dim p_dtt As DataTable = p_dic("origen2|f_dtt_condicionesCotizacion")
        ' Conditions are numbered 1 to 3 in order.
        Assert.Equal({1, 2, 3}, f_objV_columna(p_dtt, "num"))
        ' The second condition has no option chosen and shows "".
        Assert.Equal({"Contado", "", "12 meses"}, f_objV_columna(p_dtt, "opcionCondicion"))
        Dim p_dtr As DataRow = p_dic("origen3|f_dtt_calcularRentabilidad").Rows(0)
        ' Rentability is 1 minus cost over price. For activities that is 1 - 170/280, about 0.393,
        ' checked to 9 decimals.
        Assert.Equal(1 - 170 / 280, CDbl(p_dtr("rent_actividad")), 9)
        ' Spare parts come to 0.4, which equals 1 - 150/250.
        Assert.Equal(0.4, CDbl(p_dtr("rent_repuesto")), 9)
        ' A category without amounts is expected to be exactly 0.
        Assert.Equal(0.0, CDbl(p_dtr("rent_otro")))
        ' The total uses summed cost over summed price, 320/530, not an average of the three
        ' ratios. With activities at 170/280, this leaves 150/250 for the rest.
        Assert.Equal(1 - 320 / 530, CDbl(p_dtr("rent_total")), 9)
    End Sub

    <Fact>
    Sub ItemsDeCotizacionAgrupadosConRecargo()
        ' Items are flattened into one table whose rows follow the kit, its equipment, that
        ' equipment's items, then the other groups.
        Dim p_dtt As DataTable = f_dic_fuentes(f_obj_info(3, "id=1"))("origen1|f_dtt_adecuarItemsCotizacionLanvemex")
        ' Leading spaces show nesting: 5 for a top row, 9 for equipment inside the kit, and 10 for
        ' that equipment's items.
        Assert.Equal({"     Kit Preventivo 5000h", "         Compresor 1", "          Cambio de aceite", "          Filtro de aceite",
                      "     Bomba de respaldo", "     Revision general", "     Cambio de aceite", "     Filtro de aceite"},
                     f_objV_columna(p_dtt, "itemDocumento"))
        ' id_subtipocatalogo holds group labels instead of ids, and rows nested in the kit carry
        ' the kit's label.
        Assert.Equal({"Kits", "Kits", "Kits", "Kits", "Equipos Adicionales", "Actividades de Kit", "Servicios", "Repuestos"},
                     f_objV_columna(p_dtt, "id_subtipocatalogo"))
        ' The kit carries its equipment's planned amounts at a mark-up of 15 %, over its own quantity.
        Dim p_dtr As DataRow = p_dtt.Rows(0)
        ' Trace: 300 × 1.15 = 345 subtotal, 345 / 2 = 172.5 unit value, 345 × 0.12 = 41.4 IVA, 345
        ' + 41.4 = 386.4 total. The executed 300 / 2 gives 150. Rounding to 6 places absorbs
        ' floating error.
        Assert.Equal({2.0, 345.0, 172.5, 41.4, 386.4, 300.0, 150.0, 3.0}, {"cantidadPlaneado", "subtotalPlaneado", "valorUnitarioPlaneado", "ivaPlaneado", "totalPlaneado", "subtotalEjecutado", "valorUnitarioEjecutado", "puntos"}.Select(Function(c) Math.Round(CDbl(p_dtr(c)), 6)))
        ' The kit's equipment row holds quantity 3, with -5 in both subtotalPlaneado and
        ' totalEjecutado.
        Assert.Equal({3.0, -5.0, -5.0}, {"cantidadPlaneado", "subtotalPlaneado", "totalEjecutado"}.Select(Function(c) CDbl(p_dtt.Rows(1)(c))))
        ' The equipment's two items carry 0 and 4 points.
        Assert.Equal({0, 4}, {2, 3}.Select(Function(i) CInt(p_dtt.Rows(i)("puntos"))))
        p_dtr = p_dtt.Rows(4)
        ' Equipment outside the kit: 115 × 1.12 = 128.8 total, with 4 units and 5 points.
        Assert.Equal({4.0, 115.0, 128.8, 5.0}, {"cantidadPlaneado", "subtotalPlaneado", "totalPlaneado", "puntos"}.Select(Function(c) Math.Round(CDbl(p_dtr(c)), 6)))
        ' Items already in the kit are left out of their catalogue's row.
        p_dtr = p_dtt.Rows(7)
        ' The spare part is marked up as well: 150 × 1.15 = 172.5, over 3 units gives 57.5 each,
        ' and × 1.12 gives 193.2.
        Assert.Equal({3.0, 172.5, 57.5, 193.2, 150.0}, {"cantidadPlaneado", "subtotalPlaneado", "valorUnitarioPlaneado", "totalPlaneado", "subtotalEjecutado"}.Select(Function(c) Math.Round(CDbl(p_dtr(c)), 6)))
        ' With a second item the equipment's unit value is its whole subtotal over its whole quantity.
        tablas.f_dtt_consultar("INSERT INTO doc_itemDocumento (id, id_documento, id_itemDocumento_superior, id_catalogo, id_tipoCatalogo, id_subtipoCatalogo, itemDocumento, cantidadPlaneado, subtotalPlaneado) VALUES (@p0, 1, 202, 20, 1, 1, @p1, 2, 60)", 205, "Filtro de aceite")
        ' Item 205, 2 units at 60 under item 202, was just inserted. The Finally block deletes it
        ' whatever the assertions do.
        Try
            p_dtt = f_dic_fuentes(f_obj_info(3, "id=1"))("origen1|f_dtt_adecuarItemsCotizacionLanvemex")
            ' The unit value is 115 plus 60 × 1.15 = 69, over 4 + 2 = 6 units.
            Assert.Equal((115.0 + 69.0) / 6, CDbl(p_dtt.Rows(4)("valorUnitarioPlaneado")), 9)
        Finally
            tablas.f_dtt_consultar("DELETE FROM doc_itemDocumento WHERE id=@p0", 205)
        End Try
    End Sub
End Class
