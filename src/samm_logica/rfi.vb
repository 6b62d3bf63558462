' Wraps a report record and reshapes DataTables before a report or chart uses them.
' f_dtt_obtenerDataSource chooses a transformation by a code string, and
' f_dtt_obtenerSubDataSource chooses one by table name. The transformations are round-robin column
' numbering, a weekly schedule pivot, per-day monthly counts, profitability ratios, week ranges,
' numbered quotation conditions, and a regrouping of quotation items into indented blocks with a
' price factor. f_dtt_establecerSeries runs a report's count query, then trims labels, cuts to the
' top series, adds percentages, scales the Y axis and rounds. The item regrouping steps share a
' result table and a list of placed item ids, so their call order matters.
Imports capadatos.samm_datos
Imports samm_logica

Namespace samm_logica
    Public Class RFI
        ''' <summary>
        ''' Report record read by f_str_tituloReporte and f_str_codigoReporte; it is set once by
        ''' either constructor and not reassigned afterwards.
        ''' </summary>
        Private m_obj_reporte As rep_reporte

        ''' <summary>
        ''' Builds the report record from the report id and the user id; f_dtt_establecerSeries
        ''' builds its own record the same way, with -1 as the second argument.
        ''' </summary>
        Public Sub New(ByVal p_idReporte As Integer, ByVal p_idUsuario As Integer)
            Me.m_obj_reporte = New rep_reporte(p_idReporte, p_idUsuario)
        End Sub
        ''' <summary>
        ''' Keeps a report object the caller already holds, so no lookup by id happens here.
        ''' </summary>
        Public Sub New(ByVal p_obj_reporte As rep_reporte)
            Me.m_obj_reporte = p_obj_reporte
        End Sub

        ''' <summary>
        ''' Both accessors read the wrapped record. The code returned by f_str_codigoReporte is the
        ''' same field that f_dtt_establecerSeries checks for emptiness before running a query.
        ''' </summary>
        Public Function f_str_tituloReporte() As String
            Return Me.m_obj_reporte.a_str_reporte
        End Function
        Public Function f_str_codigoReporte() As String
            Return Me.m_obj_reporte.a_str_reporte_codigo
        End Function
        ''' <summary>
        ''' Numbers rows round-robin into a new column "columna" so a report can spread them over
        ''' p_int_numeroPartes columns. Example with 3: rows in their existing order get 0, 1, 2, 0,
        ''' 1, 2 and so on. The column is added without a type, so the numbers are stored as text.
        ''' </summary>
        Private Shared Function s_dividirOrigenDato(ByVal p_dtt As DataTable, ByVal p_int_numeroPartes As Integer) As DataTable
            Dim t_dtt As New DataTable
            ' Merging into a fresh table copies schema and rows, so the added column and the
            ' numbering never touch the caller's table.
            t_dtt.Merge(p_dtt)
            t_dtt.Columns.Add("columna")
            Dim t_int As Integer = 0
            For Each rowItem As DataRow In t_dtt.Rows
                ' The reset happens before the assignment, which keeps values in 0..n-1; with n =
                ' 2 the sequence is 0, 1, 0, 1.
                If t_int = p_int_numeroPartes Then
                    t_int = 0
                End If
                rowItem("columna") = t_int
                t_int += 1
            Next
            Return t_dtt
        End Function
        ''' <summary>
        ''' Pivots schedule entries into one row per name and week-year key, with one text cell per
        ''' weekday. Each entry lands in the first row of its key whose cell for that day is still
        ''' empty. When every such row is taken, a new row with the same key is added, so several
        ''' entries on one day stack into extra rows. Example: two Monday entries and one Tuesday
        ''' entry for the same name and week give row 1 with Monday and Tuesday filled and row 2
        ''' with only Monday, whatever their input order.
        ''' </summary>
        Private Shared Function programacionSemanal(ByVal p_dtt As DataTable) As DataTable
            Dim rowItem As DataRow
            Dim rowBase As DataRow
            Dim t_dtt As New DataTable
            Dim t_dtc As DataColumn
            t_dtc = New DataColumn("nombre")
            ' Every column defaults to an empty string, which the day checks below use to
            ' recognise a free cell.
            t_dtc.DefaultValue = ""
            t_dtt.Columns.Add(t_dtc)

            t_dtc = New DataColumn("semana")
            t_dtc.DefaultValue = ""
            t_dtt.Columns.Add(t_dtc)

            t_dtc = New DataColumn("lunes")
            t_dtc.DefaultValue = ""
            t_dtt.Columns.Add(t_dtc)

            t_dtc = New DataColumn("martes")
            t_dtc.DefaultValue = ""
            t_dtt.Columns.Add(t_dtc)

            t_dtc = New DataColumn("miercoles")
            t_dtc.DefaultValue = ""
            t_dtt.Columns.Add(t_dtc)

            t_dtc = New DataColumn("jueves")
            t_dtc.DefaultValue = ""
            t_dtt.Columns.Add(t_dtc)

            t_dtc = New DataColumn("viernes")
            t_dtc.DefaultValue = ""
            t_dtt.Columns.Add(t_dtc)

            t_dtc = New DataColumn("sabado")
            t_dtc.DefaultValue = ""
            t_dtt.Columns.Add(t_dtc)

            t_dtc = New DataColumn("domingo")
            t_dtc.DefaultValue = ""
            t_dtt.Columns.Add(t_dtc)

            Dim count As Integer = 0
            Dim x As Integer = 0
            Dim bol_encontro As Boolean
            For Each rowItem In p_dtt.Rows
                ' Seeds the first output row from the first entry; the search below then finds
                ' that row by its key and fills its day cell.
                If t_dtt.Rows.Count = 0 Then
                    rowBase = t_dtt.NewRow
                    ' The key joins week and year with a hyphen, so week 5 of 2024 gives "5-2024";
                    ' the same expression is rebuilt in every comparison and every new row below.
                    rowBase("semana") = rowItem("semana") & "-" & rowItem("año")
                    rowBase("nombre") = rowItem("nombre")
                    t_dtt.Rows.Add(rowBase)
                End If
                x = 0
                bol_encontro = False
                ' The scan starts from the top for every entry, so earlier rows of a key fill up
                ' before later ones.
                While x < t_dtt.Rows.Count
                    rowBase = t_dtt.Rows(x)
                    If rowBase("nombre") = rowItem("nombre") And rowBase("semana") = rowItem("semana") & "-" & rowItem("año") Then
                        ' dia_semana values 1 to 7 map to lunes through domingo. Any other value
                        ' matches no branch, so no cell is set and the code after the loop adds a
                        ' row holding only the name and week.
                        If rowItem("dia_semana") = 1 Then
                            If rowBase("lunes") = "" Then
                                ' Cell text joins fields with % in this order: prefix-number, date
                                ' as dd/MM/yyyy, start-end time, tercero, tiposervicio, equipo.
                                ' The end time adds duracion hours to desde_fh, so a start of
                                ' 08:30 with duracion 1.5 gives "08:30-10:00".
                                rowBase("lunes") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                    & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                    & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                                bol_encontro = True
                            End If
                            ' The scan stops only after a cell was filled. An occupied cell lets
                            ' it go on to the next row with the same key.
                            If bol_encontro Then Exit While
                        ElseIf rowItem("dia_semana") = 2 Then
                            If rowBase("martes") = "" Then
                                rowBase("martes") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                   & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                   & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                                bol_encontro = True
                            End If
                            If bol_encontro Then Exit While
                        ElseIf rowItem("dia_semana") = 3 Then
                            If rowBase("miercoles") = "" Then
                                rowBase("miercoles") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                   & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                   & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                                bol_encontro = True
                            End If
                            If bol_encontro Then Exit While
                        ElseIf rowItem("dia_semana") = 4 Then
                            If rowBase("jueves") = "" Then
                                rowBase("jueves") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                  & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                   & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                                bol_encontro = True
                            End If
                            If bol_encontro Then Exit While
                        ElseIf rowItem("dia_semana") = 5 Then
                            If rowBase("viernes") = "" Then
                                rowBase("viernes") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                    & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                   & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                                bol_encontro = True
                            End If
                            If bol_encontro Then Exit While
                        ElseIf rowItem("dia_semana") = 6 Then
                            If rowBase("sabado") = "" Then
                                rowBase("sabado") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                  & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                   & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                                bol_encontro = True
                            End If
                            If bol_encontro Then Exit While
                        ElseIf rowItem("dia_semana") = 7 Then
                            If rowBase("domingo") = "" Then
                                rowBase("domingo") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                 & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                 & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                                bol_encontro = True
                            End If
                            If bol_encontro Then Exit While
                        End If
                    End If
                    x += 1
                End While

                ' Reached when no row of this key had the day free, or no row had the key yet, so
                ' the entry starts a new row for the same name and week.
                If bol_encontro = False Then
                    rowBase = t_dtt.NewRow()
                    rowBase("nombre") = rowItem("nombre")
                    rowBase("semana") = rowItem("semana") & "-" & rowItem("año")
                    If rowItem("dia_semana") = 1 Then
                        rowBase("lunes") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                            & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                            & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                    ElseIf rowItem("dia_semana") = 2 Then
                        rowBase("martes") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                   & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                   & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                    ElseIf rowItem("dia_semana") = 3 Then
                        rowBase("miercoles") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                   & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                   & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                    ElseIf rowItem("dia_semana") = 4 Then
                        rowBase("jueves") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                  & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                   & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                    ElseIf rowItem("dia_semana") = 5 Then
                        rowBase("viernes") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                    & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                   & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                    ElseIf rowItem("dia_semana") = 6 Then
                        rowBase("sabado") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                  & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                   & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                    ElseIf rowItem("dia_semana") = 7 Then
                        rowBase("domingo") = rowItem("prefijo") & "-" & rowItem("documento_numero") _
                                 & "%" & Format(Date.Parse(rowItem("desde_fh")).Date, "dd/MM/yyyy") & "%" & Format(rowItem("desde_fh"), "HH:mm") & "-" _
                                 & Format(Date.Parse(rowItem("desde_fh")).AddHours(rowItem("duracion")), "HH:mm") & "%" & rowItem("tercero") & "%" & rowItem("tiposervicio") & "%" & rowItem("equipo")
                    End If

                    ' The new row joins the end of the table, so later entries for the same key
                    ' can still fill its empty days.
                    t_dtt.Rows.Add(rowBase)
                End If

            Next

            Return t_dtt
        End Function

        ''' <summary>
        ''' Replaces each "mes" value in the caller's table, in place, with a label such as "MAR -
        ''' 2024" from f_str_pasarAMeses, and returns the same table. The column must accept text
        ''' and hold values that method can parse.
        ''' </summary>
        Public Function f_dtt_crearTablaProgramacionAnual(ByVal p_dtt As DataTable) As DataTable
            For Each rowItem In p_dtt.Rows
                rowItem("mes") = Me.f_str_pasarAMeses(rowItem("mes"))
            Next
            Return p_dtt
        End Function
        ''' <summary>
        ''' Counts entries per day of the month for each sucursal, keeping only rows whose fecha_ff
        ''' month equals p_int. The year is not compared, so March rows of different years add to
        ''' the same counts, and "mes" shows the year of the last counted row. Example with p_int =
        ''' 3: two rows on 3 March and one on 10 March for one sucursal give 2 in column "3" and 1
        ''' in column "10".
        ''' </summary>
        Public Function f_dtt_crearTablaProgramacionAnualSucursal(ByVal p_dtt As DataTable, ByVal p_int As Integer)
            Dim col As DataColumn
            Dim rowBase As DataRow
            Dim t_dtt As New DataTable
            col = New DataColumn("sucursal")
            t_dtt.Columns.Add(col)
            ' Day columns are named "1" to "31" and default to 0. Because "sucursal" sits at
            ' position 0, the column named d is also at position d, which rowBase(Day) relies on
            ' below, since an Integer index selects by position. The columns are untyped, so
            ' counts are kept as text and re-read as numbers by each += 1.
            For i = 1 To 31
                col = New DataColumn(i)
                col.DefaultValue = 0
                t_dtt.Columns.Add(col)
            Next
            ' "mes" holds "month-year" text until the final loop turns it into a label.
            t_dtt.Columns.Add("mes")
            For Each rowItem As DataRow In p_dtt.Rows
                If CDate(rowItem("fecha_ff")).Month = p_int Then
                    Dim bol As Integer = 0
                    ' Every row with the same sucursal is incremented, but a new row is added only
                    ' when none matched, so there is at most one row per sucursal. bol works as a
                    ' flag: any nonzero value means a row was found.
                    For Each rowBase In t_dtt.Rows
                        If rowBase("sucursal") = rowItem("sucursal") Then
                            rowBase(CDate(rowItem("fecha_ff")).Day) += 1
                            rowBase("mes") = CDate(rowItem("fecha_ff")).Month & "-" & CDate(rowItem("fecha_ff")).Year
                            bol = 5
                        End If
                    Next
                    If bol = 0 Then
                        rowBase = t_dtt.NewRow
                        rowBase("sucursal") = rowItem("sucursal")
                        rowBase(CDate(rowItem("fecha_ff")).Day) += 1
                        rowBase("mes") = CDate(rowItem("fecha_ff")).Month & "-" & CDate(rowItem("fecha_ff")).Year
                        t_dtt.Rows.Add(rowBase)
                    End If
                End If

            Next
            ' Turns each "month-year" value into its display label once all counting is done.
            For Each rowItem As DataRow In t_dtt.Rows
                rowItem("mes") = Me.f_str_pasarAMeses(rowItem("mes"))
            Next
            Return t_dtt
        End Function
        ''' <summary>
        ''' Same counting as f_dtt_crearTablaProgramacionAnualSucursal, grouped by equipo instead of
        ''' sucursal. "equipo" at position 0 keeps day d at column position d.
        ''' </summary>
        Public Function f_dtt_crearTablaProgramacionAnualEquipo(ByVal p_dtt As DataTable, ByVal p_int As Integer)
            Dim col As DataColumn
            Dim rowBase As DataRow
            Dim t_dtt As New DataTable
            col = New DataColumn("equipo")
            t_dtt.Columns.Add(col)
            For i = 1 To 31
                col = New DataColumn(i)
                col.DefaultValue = 0
                t_dtt.Columns.Add(col)
            Next
            t_dtt.Columns.Add("mes")
            For Each rowItem As DataRow In p_dtt.Rows
                If CDate(rowItem("fecha_ff")).Month = p_int Then
                    Dim bol As Integer = 0
                    For Each rowBase In t_dtt.Rows
                        If rowBase("equipo") = rowItem("equipo") Then
                            rowBase(CDate(rowItem("fecha_ff")).Day) += 1
                            rowBase("mes") = CDate(rowItem("fecha_ff")).Month & "-" & CDate(rowItem("fecha_ff")).Year
                            bol = 5
                        End If
                    Next
                    If bol = 0 Then
                        rowBase = t_dtt.NewRow
                        rowBase("equipo") = rowItem("equipo")
                        rowBase(CDate(rowItem("fecha_ff")).Day) += 1
                        rowBase("mes") = CDate(rowItem("fecha_ff")).Month & "-" & CDate(rowItem("fecha_ff")).Year
                        t_dtt.Rows.Add(rowBase)
                    End If
                End If

            Next
            For Each rowItem As DataRow In t_dtt.Rows
                rowItem("mes") = Me.f_str_pasarAMeses(rowItem("mes"))
            Next
            Return t_dtt
        End Function

        ''' <summary>
        ''' Turns "m-yyyy" into a three-letter upper-case month name, " - " and the year; a plain
        ''' "m" uses the current year. The name comes from the current culture's month names, so
        ''' "3-2024" gives "MAR - 2024" in English or Spanish. Text that is not a number throws from
        ''' Integer.Parse, and a month outside 1..12 throws from the Date constructor.
        ''' </summary>
        Private Function f_str_pasarAMeses(ByVal p_int_mes As String) As String

            Dim t_dat_fecha As Date
            If p_int_mes.Split("-").Length > 1 Then
                t_dat_fecha = New Date(Integer.Parse(p_int_mes.Split("-")(1)), Integer.Parse(p_int_mes.Split("-")(0)), 1)
            Else
                t_dat_fecha = New Date(Today.Year, Integer.Parse(p_int_mes.Split("-")(0)), 1)
            End If

            Return Format(t_dat_fecha, "MMMM").Substring(0, 3).ToUpper & " - " & t_dat_fecha.Year
        End Function
        ''' <summary>
        ''' Selects a transformation by the report's data-source code; an unknown code returns the
        ''' table unchanged. f_dtt_crearTablaProgramacionAnual, f_dtt_calcularRentabilidad,
        ''' f_dtt_programacionSemanal2 and f_dtt_otEnBlanco change and return the same table.
        ''' s_dividirOrigenDato, f_dtt_condicionesCotizacion and
        ''' f_dtt_adecuarItemsCotizacionLanvemex return new tables.
        ''' </summary>
        Public Function f_dtt_obtenerDataSource(ByVal p_str_origenDato As String, ByVal p_str_codigoOrigenDato As String, ByVal p_dtt As DataTable) As DataTable
            Select Case p_str_codigoOrigenDato
                Case "f_dtt_movimientoEquipo"
                    Return Global.samm_logica.Equipo.f_dtt_movimientoEquipo(p_dtt)
                Case "s_dividirOrigenDato(3)"
                    Return s_dividirOrigenDato(p_dtt, 3)
                Case "s_dividirOrigenDato(2)"
                    Return s_dividirOrigenDato(p_dtt, 2)
                Case "f_dtt_crearTablaProgramacionAnual"
                    Return Me.f_dtt_crearTablaProgramacionAnual(p_dtt)
                Case "f_dtt_adecuarItemsCotizacionLanvemex"
                    Return Me.f_dtt_adecuarItemsCotizacionLanvemex(p_dtt)
                Case "f_dtt_programacionSemanal2"
                    Return Me.f_dtt_programacionSemanal2(p_dtt)
                Case "f_dtt_calcularRentabilidad"
                    Return Me.f_dtt_calcularRentabilidad(p_dtt)
                Case "f_dtt_condicionesCotizacion"
                    Return Me.f_dtt_condicionesCotizacion(p_dtt)
                Case "f_dtt_otEnBlanco"
                    Return Me.f_dtt_otEnBlanco(p_dtt)
                Case Else
                    Return p_dtt
            End Select
        End Function
        ''' <summary>
        ''' Adds four Double ratio columns to the caller's table and fills them per row as 1 minus
        ''' cost over quantity, per category and overall, with 0 whenever the divisor is 0. Running
        ''' it twice on one table fails because the columns already exist. Example: activities 60
        ''' over 100, spare parts 30 over 50 and others 0 over 0 give 0.4, 0.4 and 0, with a total
        ''' of 1 - 90/150 = 0.4.
        ''' </summary>
        Private Function f_dtt_calcularRentabilidad(ByVal p_dtt As DataTable) As DataTable
            p_dtt.Columns.Add(New DataColumn("rent_actividad", GetType(Double)))
            p_dtt.Columns.Add(New DataColumn("rent_repuesto", GetType(Double)))
            p_dtt.Columns.Add(New DataColumn("rent_otro", GetType(Double)))
            p_dtt.Columns.Add(New DataColumn("rent_total", GetType(Double)))

            Dim t_dbl_inverso, t_dbl_total As Double
            For Each rowItem As DataRow In p_dtt.Rows
                If rowItem("cantidadEjecutadoActividades") = 0 Then
                    rowItem("rent_actividad") = 0
                Else
                    rowItem("rent_actividad") = 1 - CDbl(rowItem("costoEjecutadoActividades") / rowItem("cantidadEjecutadoActividades"))
                End If

                If rowItem("cantidadEjecutadoRepuestos") = 0 Then
                    rowItem("rent_repuesto") = 0
                Else
                    rowItem("rent_repuesto") = 1 - CDbl(rowItem("costoEjecutadoRepuestos") / rowItem("cantidadEjecutadoRepuestos"))
                End If

                If rowItem("cantidadEjecutadoOtros") = 0 Then
                    rowItem("rent_otro") = 0
                Else
                    rowItem("rent_otro") = 1 - CDbl(rowItem("costoEjecutadoOtros") / rowItem("cantidadEjecutadoOtros"))
                End If

                ' The overall ratio pools the three categories instead of averaging their ratios,
                ' so a category whose own divisor is 0 still adds its cost to the pooled sum.
                t_dbl_total = rowItem("cantidadEjecutadoOtros") + rowItem("cantidadEjecutadoRepuestos") + rowItem("cantidadEjecutadoActividades")
                t_dbl_inverso = rowItem("costoEjecutadoActividades") + rowItem("costoEjecutadoRepuestos") + rowItem("costoEjecutadoOtros")
                If t_dbl_total = 0 Then
                    rowItem("rent_total") = 0
                Else
                    rowItem("rent_total") = 1 - CDbl(t_dbl_inverso / t_dbl_total)
                End If
            Next
            Return p_dtt
        End Function

        ''' <summary>
        ''' Adds "fechaSemana" to the caller's table with the Monday-to-Sunday range around 1
        ''' January of ano plus 7 × (semana - 1) days. Example: ano 2024, semana 2 lands on 8
        ''' January, a Monday, giving "08/01/2024 - 14/01/2024". For 2023, semana 1, 1 January is a
        ''' Sunday, so the range is the week ending that day: "26/12/2022 - 01/01/2023".
        ''' </summary>
        Private Function f_dtt_programacionSemanal2(ByVal p_dtt As DataTable) As DataTable
            Dim t_dat_base, t_dat_lunes, t_dat_domingo As Date

            p_dtt.Columns.Add("fechaSemana", GetType(String))

            For Each rowItem As DataRow In p_dtt.Rows
                t_dat_base = New Date(rowItem("ano"), 1, 1)
                t_dat_base = t_dat_base.AddDays(7 * (rowItem("semana") - 1))

                t_dat_lunes = Me.f_dat_calcularLunes(t_dat_base)
                t_dat_domingo = Me.f_dat_calcularDomingo(t_dat_base)

                rowItem("fechaSemana") = Format(t_dat_lunes, "dd/MM/yyyy") & " - " & Format(t_dat_domingo, "dd/MM/yyyy")
            Next

            Return p_dtt
        End Function
        ''' <summary>
        ''' Treats Monday as the first weekday. DayOfWeek counts Sunday as 0, so Sunday steps back 6
        ''' days and any other day steps back DayOfWeek - 1; Wednesday goes back 2 days. The ByRef
        ''' date is read but not changed.
        ''' </summary>
        Private Function f_dat_calcularLunes(ByRef p_dat As Date) As Date
            Dim t_int As Integer = p_dat.DayOfWeek - 1
            If t_int = -1 Then
                Return p_dat.AddDays(-6)
            Else
                Return p_dat.AddDays(-1 * t_int)
            End If
        End Function
        ''' <summary>
        ''' Returns the Sunday that ends the Monday-first week. A Sunday stays as it is; any other
        ''' day moves forward 7 - DayOfWeek days, so Thursday (4) moves 3 days.
        ''' </summary>
        Private Function f_dat_calcularDomingo(ByRef p_dat As Date) As Date
            Dim t_int As Integer = 7 - p_dat.DayOfWeek
            If t_int = 7 Then
                Return p_dat
            Else
                Return p_dat.AddDays(t_int)
            End If
        End Function

        ''' <summary>
        ''' Adds one row with id_ = -1 when the table is empty, so the report receives a single row
        ''' instead of none. The table must already have an "id_" column; non-empty tables pass
        ''' through unchanged.
        ''' </summary>
        Private Function f_dtt_otEnBlanco(ByRef p_dtt As DataTable) As DataTable
            If p_dtt.Rows.Count = 0 Then
                Dim rowItem As DataRow = p_dtt.NewRow
                rowItem("id_") = -1
                p_dtt.Rows.Add(rowItem)
            End If
            Return p_dtt
        End Function

        ''' <summary>
        ''' Finds a report id by its reporte_codigo. Single quotes are doubled so a code containing
        ''' ' stays one literal in the filter. Returns the first match's id, or 0 when no report has
        ''' that code.
        ''' </summary>
        Public Shared Function f_int_idReporteXRDL(ByVal p_str_rdl As String, ByVal p_str_eid As String) As Integer
            Dim t_dtt As DataTable = rep_reporte.f_dttrep_reportes("reporte_codigo='" & Replace(p_str_rdl, "'", "''") & "'", "", "id", p_str_eid)
            If t_dtt.Rows.Count > 0 Then
                Return t_dtt.Rows(0)("id")
            End If
            Return 0
        End Function
        ''' <summary>
        ''' Returns the full condition list, numbered 1, 2, 3 and so on in the order loaded.
        ''' opcionCondicion is taken from the document rows whose condition text equals the list
        ''' entry. Conditions with no match keep an empty option, and when several rows match one
        ''' condition, the last one in p_dtt wins.
        ''' </summary>
        Private Function f_dtt_condicionesCotizacion(ByVal p_dtt As DataTable) As DataTable
            Dim t_dtt_condiciones As DataTable = doc_condicion.f_dttdoc_condiciones("", "", "id,condicion", "01")
            Dim t_int_num As Integer = 1
            t_dtt_condiciones.Columns.Add("num", GetType(Integer))
            t_dtt_condiciones.Columns.Add("opcionCondicion", GetType(String))
            For Each rowItem As DataRow In t_dtt_condiciones.Rows
                rowItem("opcionCondicion") = ""
                rowItem("num") = t_int_num
                t_int_num += 1
                For Each rowBase As DataRow In p_dtt.Rows
                    If rowBase("doc_condicion_condicion") = rowItem("condicion") Then
                        rowItem("opcionCondicion") = rowBase("opcionCondicion")
                    End If
                Next
            Next
            Return t_dtt_condiciones
        End Function

        ''' <summary>
        ''' Chooses the transformation by DataTable.TableName, so callers must set that name.
        ''' rep_variablesMedicionXOT and rep_especificacionesTecnicasXOT split into 3 columns,
        ''' rep_checkListXOT into 2, and rep_programacionSemanal is pivoted by week. Any other name
        ''' returns the table unchanged.
        ''' </summary>
        Public Shared Function f_dtt_obtenerSubDataSource(ByVal p_dtt As DataTable) As DataTable
            If p_dtt.TableName = "rep_variablesMedicionXOT" Then
                Return s_dividirOrigenDato(p_dtt, 3)
            ElseIf p_dtt.TableName = "rep_especificacionesTecnicasXOT" Then
                Return s_dividirOrigenDato(p_dtt, 3)
            ElseIf p_dtt.TableName = "rep_checkListXOT" Then
                Return s_dividirOrigenDato(p_dtt, 2)
            ElseIf p_dtt.TableName = "rep_programacionSemanal" Then
                Return programacionSemanal(p_dtt)
            End If
            Return p_dtt
        End Function
        ''' <summary>
        ''' Loads the permissions of profile p_int_perfil into a new Seguridad object, then asks
        ''' whether that profile holds the "exportar" right on the given table.
        ''' </summary>
        Public Shared Function f_bol_permisoExportarExcel(ByVal p_int_perfil As Integer, ByVal p_str_tabla As String, ByVal p_str_eid As String) As Boolean
            Dim t_oSeguridad As New Seguridad()
            t_oSeguridad.s_setPermisos(p_int_perfil)
            Return t_oSeguridad.f_bln_tienePermiso(p_str_tabla, "exportar")
        End Function
        ''' <summary>
        ''' Builds the regrouped item table: the schema comes from s_agregarColumnas, then
        ''' s_agruparPorSubtipoCatalogo fills the rows. An empty input returns an empty table with
        ''' the same columns plus "puntos". The row check also meets the grouping step's need for a
        ''' row 0.
        ''' </summary>
        Private Function f_dtt_adecuarItemsCotizacionLanvemex(ByVal p_dtt As DataTable) As DataTable
            Dim t_dtt As New DataTable
            s_agregarColumnas(t_dtt, p_dtt)
            If p_dtt.Rows.Count > 0 Then
                s_agruparPorSubtipoCatalogo(t_dtt, p_dtt)
            End If
            Return t_dtt
        End Function
        ''' <summary>
        ''' Prepares the items and decides the grouping order. It sorts by id_subtipoCatalogo
        ''' descending, completes tempario items from their detail rows, collects each positive
        ''' subtipo once in the order met, and reads the price factor. KITs (subtipo 6) and
        ''' additional equipment (subtipo 12) run first and record the ids they place. Every
        ''' collected subtipo, 6 and 12 included, then goes through s_ordenarOtrosTiposCatalogo,
        ''' which groups the rows not yet placed by catalog.
        ''' </summary>
        Private Sub s_agruparPorSubtipoCatalogo(ByRef t_dtt As DataTable, ByRef p_dtt As DataTable)
            Dim t_int_idDocumento As Integer = 0
            Dim t_dtv As New DataView(p_dtt)
            Dim t_dtv_detalleTempario As DataView
            Dim t_int_subtipoCatalogo_aux As Integer = 0
            Dim t_intV_itemsInsertados As New ArrayList
            Dim t_intV_caratulasFormularios As New ArrayList
            Dim t_dbl_porcentaje As Double
            t_dtv.Sort = "id_subtipoCatalogo desc"
            ' Reads row 0, so the table must have at least one row;
            ' f_dtt_adecuarItemsCotizacionLanvemex checks this before calling. The tempario
            ' details of the whole document are loaded once and filtered per item below.
            t_dtv_detalleTempario = New DataView(doc_documento_catalogo_tempario.f_dttdoc_documento_catalogo_temparios("id_documento=" & p_dtt.Rows(0)("id_documento"), "1", "id_itemDocumento,[id_catalogo.tempario] as id_tempario,cat_catalogo_tempario_id_subtipocatalogo as id_subtipoCatalogo", "01"))
            ' Works on a sorted copy. Because the parameter is ByRef, the caller's variable now
            ' points at that copy, while the table first given to
            ' f_dtt_adecuarItemsCotizacionLanvemex is not modified.
            p_dtt = t_dtv.ToTable.Copy
            If p_dtt.Rows.Count > 0 Then
                t_int_idDocumento = p_dtt.Rows(0)("id_documento")
            End If

            For Each rowItem As DataRow In p_dtt.Rows
                ' Items with id_catalogo 0 take subtipo, tipo and num from their first tempario
                ' detail row, and num later feeds the cat_catalogo lookup in s_ordenarKITs. Items
                ' with no detail row keep their values.
                If rowItem("id_catalogo") = 0 Then
                    t_dtv_detalleTempario.RowFilter = "id_itemDocumento=" & rowItem("id")
                    If t_dtv_detalleTempario.ToTable.Rows.Count > 0 Then
                        rowItem("id_subtipoCatalogo") = t_dtv_detalleTempario.ToTable.Rows(0)("id_subtipoCatalogo")
                        rowItem("id_tipoCatalogo") = enu_tipoCatalogo.tempario
                        rowItem("num") = t_dtv_detalleTempario.ToTable.Rows(0)("id_tempario")
                    End If
                End If
                ' Collects each subtipo above 0 once, in the order rows are visited; that order
                ' drives the final loop of this method.
                If rowItem("id_subtipoCatalogo") > 0 And rowItem("id_subtipoCatalogo") <> t_int_subtipoCatalogo_aux And Not t_intV_itemsInsertados.Contains(rowItem("id_subtipoCatalogo")) Then
                    t_int_subtipoCatalogo_aux = rowItem("id_subtipoCatalogo")
                    t_intV_itemsInsertados.Add(t_int_subtipoCatalogo_aux)
                End If
            Next
            Dim t_dtt_documentoAtributo As DataTable
            ' The factor comes from the document's MEquipos attribute. The ordering routines apply
            ' it only to planned money of item-type rows.
            t_dtt_documentoAtributo = doc_documentoAtributo.f_dttdoc_documentoAtributos("cat_atributo_atributo_codigo='MEquipos' and id_documento=" & t_int_idDocumento, "", "equ_opcionAtributo_opcionAtributo_codigo as opcion", "01")
            t_dbl_porcentaje = 1
            If t_dtt_documentoAtributo.Rows.Count > 0 Then
                If t_dtt_documentoAtributo.Rows(0)("opcion").ToString.Split("_").Length = 2 Then
                    If t_dtt_documentoAtributo.Rows(0)("opcion").split("_")(0) = "F" Then
                        ' The option code has the form "F_<percent>". Example: "F_15" gives a
                        ' factor of 1.15. A comma is read as a decimal point, so "F_12.5" and
                        ' "F_12,5" both give 1.125 in any culture. Any other prefix, or a code that
                        ' does not split into exactly two parts, leaves the factor at 1. Only the
                        ' first attribute row is read.
                        t_dbl_porcentaje = 1 + Double.Parse(CStr(t_dtt_documentoAtributo.Rows(0)("opcion").split("_")(1)).Replace(",", "."), Globalization.CultureInfo.InvariantCulture) / 100
                    Else
                        t_dbl_porcentaje = 1
                    End If
                End If
            End If

            ' Order matters. The KIT and additional-equipment routines add the ids they place to
            ' t_intV_caratulasFormularios, and s_ordenarOtrosTiposCatalogo skips those ids;
            ' running it first would count the same items twice.
            If t_intV_itemsInsertados.Contains(6) Then s_ordenarKITs(t_dtt, p_dtt, t_intV_caratulasFormularios, 6, t_dbl_porcentaje)
            If t_intV_itemsInsertados.Contains(12) Then s_ordenarEquiposAdicionales(t_dtt, p_dtt, t_intV_caratulasFormularios, 12, t_dbl_porcentaje)
            For Each item As Integer In t_intV_itemsInsertados
                s_ordenarOtrosTiposCatalogo(t_dtt, p_dtt, t_intV_caratulasFormularios, item, t_dbl_porcentaje)
            Next

        End Sub

        ''' <summary>
        ''' Copies each column's name, type and default into the result table. The exception is
        ''' id_subtipocatalogo, which becomes String because the ordering routines write the
        ''' subtipo's name there rather than its id. Then adds "puntos" as an Integer defaulting to
        ''' 0.
        ''' </summary>
        Private Sub s_agregarColumnas(ByRef t_dtt As DataTable, ByRef p_dtt As DataTable)
            Dim t_dtc_new As DataColumn

            For Each t_dtc As DataColumn In p_dtt.Columns
                t_dtc_new = New DataColumn
                t_dtc_new.ColumnName = t_dtc.ColumnName
                If t_dtc_new.ColumnName = "id_subtipocatalogo" Then
                    t_dtc_new.DataType = GetType(String)
                Else
                    t_dtc_new.DataType = t_dtc.DataType
                End If
                t_dtc_new.DefaultValue = t_dtc.DefaultValue
                t_dtt.Columns.Add(t_dtc_new)
            Next

            t_dtc_new = New DataColumn("puntos", GetType(Integer))
            t_dtc_new.DefaultValue = 0
            t_dtt.Columns.Add(t_dtc_new)
        End Sub

        ''' <summary>
        ''' Lays out KIT blocks in three indent levels: a KIT header (5 spaces), its equipment with
        ''' non-KIT children (9 spaces), and their activities (10 spaces). Activities are summed
        ''' into the equipment row, and the equipment's subtotal and IVA are then added to the KIT
        ''' header. Finally the equipment's money cells are set to -5, like the activity rows. The
        ''' factor multiplies only planned money of itemDocumento-type activities: subtotal 100, IVA
        ''' 19 and factor 1.15 give 115 and 21.85.
        ''' </summary>
        Private Sub s_ordenarKITs(ByRef t_dtt As DataTable, ByRef p_dtt As DataTable, ByRef t_intV_itemsInsertados As ArrayList, ByVal t_int As Integer, ByVal p_dbl_porcentaje As Double)
            Dim t_dtv As New DataView(p_dtt), t_dtv_aux As DataView
            Dim t_dtr As DataRow
            Dim t_dtt_kit As DataTable
            Dim t_dtt_equipos As DataTable
            Dim t_dbl_porcentaje As Double

            ' Selects top-level KIT headers: this subtipo, no parent item and id_catalogo 0.
            t_dtv.RowFilter = "id_subtipoCatalogo=" & t_int & " and id_itemDocumento_superior=0 and id_catalogo=0"

            Dim t_str_nombre_subtipoCatalogo As String = New cat_subtipoCatalogo(t_int, -1).a_str_subtipoCatalogo

            ' Copies are taken before each loop because t_dtv.RowFilter is reassigned inside the
            ' loops, which would otherwise change the rows being iterated.
            t_dtt_kit = t_dtv.ToTable.Copy

            ' The full tempario detail is loaded once here and re-filtered by
            ' f_int_puntosXCatalogo for every activity.
            t_dtv_aux = New DataView(cat_detalleTempario.f_dttcat_detalleTemparios("", "", "id,id_catalogo,cat_catalogo_tempario_id_subtipocatalogo,[id_catalogo.tempario],cantidadEstandar,cat_catalogo_id_subtipoCatalogo", "01"), "", "", DataViewRowState.CurrentRows)

            Dim t_dtt_subtipos As DataTable = cat_subtipoCatalogo.f_dttcat_subtipoCatalogos("id_tipoCatalogo=" & enu_tipoCatalogo.kitActividades, "", "id", "01")
            ' Comma-separated ids of the KIT-activity subtipos, used in the IN (...) filter inside
            ' f_int_puntosXCatalogo.
            Dim t_str_equipos As String = Miscelanea.f_str_campoToComas(t_dtt_subtipos, "id", ",")
            Dim t_cat As cat_catalogo
            Dim t_rowAux As DataRow
            Dim t_int_indiceItemKIT As Integer
            Dim t_int_indiceItemEquipo As Integer
            For Each t_dtr In t_dtt_kit.Rows
                t_rowAux = t_dtt.NewRow
                t_rowAux("id") = t_dtr("id")
                ' num holds the tempario id set by s_agruparPorSubtipoCatalogo for tempario items;
                ' the catalog record supplies the inventory code shown on the header.
                t_cat = New cat_catalogo(t_dtr("num"), -1)
                t_rowAux("catalogo_codigo") = t_cat.a_str_codigoInventario
                t_rowAux("id_itemDocumento_superior") = 0
                t_rowAux("itemDocumento") = "     " & t_dtr("itemDocumento")
                t_rowAux("detalle") = ""
                t_rowAux("id_subtipoCatalogo") = t_str_nombre_subtipoCatalogo
                t_rowAux("id_catalogo") = 0
                t_rowAux("valorUnitarioPlaneado") = 0
                t_rowAux("cantidadPlaneado") = 0
                t_rowAux("ivaPlaneado") = 0
                t_rowAux("subtotalPlaneado") = 0
                t_rowAux("totalPlaneado") = 0
                t_rowAux("valorUnitarioEjecutado") = 0
                t_rowAux("cantidadEjecutado") = 0
                t_rowAux("ivaEjecutado") = 0
                t_rowAux("subtotalEjecutado") = 0
                t_rowAux("totalEjecutado") = 0
                t_dtt.Rows.Add(t_rowAux)
                ' The header's index is kept because later sums update this row after other rows
                ' have been appended below it.
                t_int_indiceItemKIT = t_dtt.Rows.Count - 1
                t_dtv.RowFilter = "id_itemDocumento_superior=" & t_dtr("id") & " and id_catalogo=0"
                t_dtt_equipos = t_dtv.ToTable.Copy
                For Each t_dtr_equipo As DataRow In t_dtt_equipos.Rows
                    t_dtv.RowFilter = "id_itemDocumento_superior=" & t_dtr_equipo("id") & " and id_tipocatalogo<>" & enu_tipoCatalogo.kitActividades
                    ' An equipment row is written only when the equipment has children other than
                    ' KIT activities. Otherwise only its KIT-activity children are read further
                    ' down, for points.
                    If t_dtv.ToTable.Rows.Count > 0 Then

                        t_rowAux = t_dtt.NewRow
                        t_rowAux("id") = t_dtr_equipo("id")
                        t_rowAux("id_catalogo") = t_dtr_equipo("id_catalogo")
                        t_rowAux("itemDocumento") = "         " & t_dtr_equipo("itemDocumento")
                        t_rowAux("id_subtipoCatalogo") = t_str_nombre_subtipoCatalogo
                        t_rowAux("valorUnitarioPlaneado") = 0
                        t_rowAux("cantidadPlaneado") = 0
                        t_rowAux("subtotalPlaneado") = 0
                        t_rowAux("ivaPlaneado") = 0
                        t_rowAux("totalPlaneado") = 0
                        t_rowAux("valorUnitarioEjecutado") = 0
                        t_rowAux("cantidadEjecutado") = 0
                        t_rowAux("subtotalEjecutado") = 0
                        t_rowAux("ivaEjecutado") = 0
                        t_rowAux("totalEjecutado") = 0
                        t_dtt.Rows.Add(t_rowAux)
                        t_int_indiceItemEquipo = t_dtt.Rows.Count - 1
                        For Each t_dtr_actividad As DataRow In t_dtv.ToTable.Rows
                            ' The factor applies only to itemDocumento-type activities; every
                            ' other type uses 1.
                            t_dbl_porcentaje = IIf(t_dtr_actividad("id_tipocatalogo") = enu_tipoCatalogo.itemDocumento, p_dbl_porcentaje, 1)

                            t_rowAux = t_dtt.NewRow
                            t_rowAux("id") = t_dtr_actividad("id")
                            t_rowAux("id_catalogo") = t_dtr_actividad("id_catalogo")
                            t_rowAux("itemDocumento") = "          " & t_dtr_actividad("itemDocumento")
                            t_rowAux("catalogo_codigo") = t_dtr_actividad("catalogo_codigo")
                            t_rowAux("valorUnitarioPlaneado") = -5
                            t_rowAux("subtotalPlaneado") = -5
                            t_rowAux("ivaPlaneado") = -5
                            t_rowAux("totalPlaneado") = -5
                            t_rowAux("valorUnitarioEjecutado") = -5
                            t_rowAux("subtotalEjecutado") = -5
                            t_rowAux("ivaEjecutado") = -5
                            t_rowAux("totalEjecutado") = -5
                            ' The equipment row accumulates quantities and money over its
                            ' activities. Executed money is summed without the factor.
                            t_dtt.Rows(t_int_indiceItemEquipo)("cantidadPlaneado") += t_dtr_actividad("cantidadPlaneado")
                            t_dtt.Rows(t_int_indiceItemEquipo)("valorUnitarioPlaneado") += t_dtr_actividad("valorUnitarioPlaneado") * t_dbl_porcentaje
                            t_dtt.Rows(t_int_indiceItemEquipo)("subtotalPlaneado") += t_dtr_actividad("subtotalPlaneado") * t_dbl_porcentaje
                            t_dtt.Rows(t_int_indiceItemEquipo)("ivaPlaneado") += t_dtr_actividad("ivaPlaneado") * t_dbl_porcentaje
                            t_dtt.Rows(t_int_indiceItemEquipo)("totalPlaneado") += t_dtr_actividad("totalPlaneado") * t_dbl_porcentaje
                            t_dtt.Rows(t_int_indiceItemEquipo)("cantidadEjecutado") += t_dtr_actividad("cantidadEjecutado")
                            t_dtt.Rows(t_int_indiceItemEquipo)("ivaEjecutado") += t_dtr_actividad("ivaEjecutado")
                            t_dtt.Rows(t_int_indiceItemEquipo)("subtotalEjecutado") += t_dtr_actividad("subtotalEjecutado")
                            t_dtt.Rows(t_int_indiceItemEquipo)("valorUnitarioEjecutado") += t_dtr_actividad("valorUnitarioEjecutado")
                            t_dtt.Rows(t_int_indiceItemEquipo)("totalEjecutado") += t_dtr_actividad("totalEjecutado")

                            t_rowAux("cantidadPlaneado") = t_dtr_actividad("cantidadPlaneado")
                            t_rowAux("cantidadEjecutado") = t_dtr_actividad("cantidadEjecutado")
                            t_rowAux("id_subtipoCatalogo") = t_str_nombre_subtipoCatalogo
                            ' Points are the planned quantity times the standard quantity found by
                            ' f_int_puntosXCatalogo, which is 0 when no matching detail exists.
                            ' Example: quantity 3 and a standard of 2 give 6.
                            t_rowAux("puntos") = t_dtr_actividad("cantidadPlaneado") * f_int_puntosXCatalogo(t_dtv_aux, t_dtr_actividad("id_catalogo"), t_str_equipos)
                            ' Recording the id keeps s_ordenarOtrosTiposCatalogo from grouping
                            ' this activity a second time.
                            t_intV_itemsInsertados.Add(t_dtr_actividad("id"))
                            t_dtt.Rows.Add(t_rowAux)
                        Next

                        ' The KIT header's quantity comes from the stored item, and both planned
                        ' and executed quantity take the planned figure. Unit value is subtotal
                        ' over quantity, with 1 as divisor when quantity is 0, and total is
                        ' subtotal plus IVA. Example: subtotal 115 and quantity 2 give a unit
                        ' value of 57.5.
                        Dim t_iDoc As New doc_itemDocumento(t_dtt.Rows(t_int_indiceItemKIT)("id"), -1)
                        t_dtt.Rows(t_int_indiceItemKIT)("cantidadPlaneado") = t_iDoc.a_dbl_cantidadPlaneado
                        t_dtt.Rows(t_int_indiceItemKIT)("cantidadEjecutado") = t_iDoc.a_dbl_cantidadPlaneado
                        t_dtt.Rows(t_int_indiceItemKIT)("subtotalPlaneado") += t_dtt.Rows(t_int_indiceItemEquipo)("subtotalPlaneado")
                        t_dtt.Rows(t_int_indiceItemKIT)("valorUnitarioPlaneado") = t_dtt.Rows(t_int_indiceItemKIT)("subtotalPlaneado") / IIf(t_dtt.Rows(t_int_indiceItemKIT)("cantidadPlaneado") = 0, 1, t_dtt.Rows(t_int_indiceItemKIT)("cantidadPlaneado"))
                        t_dtt.Rows(t_int_indiceItemKIT)("ivaPlaneado") += t_dtt.Rows(t_int_indiceItemEquipo)("ivaPlaneado")
                        t_dtt.Rows(t_int_indiceItemKIT)("totalPlaneado") = t_dtt.Rows(t_int_indiceItemKIT)("subtotalPlaneado") + t_dtt.Rows(t_int_indiceItemKIT)("ivaPlaneado")
                        t_dtt.Rows(t_int_indiceItemKIT)("subtotalEjecutado") += t_dtt.Rows(t_int_indiceItemEquipo)("subtotalEjecutado")
                        t_dtt.Rows(t_int_indiceItemKIT)("valorUnitarioEjecutado") = t_dtt.Rows(t_int_indiceItemKIT)("subtotalEjecutado") / IIf(t_dtt.Rows(t_int_indiceItemKIT)("cantidadEjecutado") = 0, 1, t_dtt.Rows(t_int_indiceItemKIT)("cantidadEjecutado"))
                        t_dtt.Rows(t_int_indiceItemKIT)("ivaEjecutado") += t_dtt.Rows(t_int_indiceItemEquipo)("ivaEjecutado")
                        t_dtt.Rows(t_int_indiceItemKIT)("totalEjecutado") = t_dtt.Rows(t_int_indiceItemKIT)("subtotalEjecutado") + t_dtt.Rows(t_int_indiceItemKIT)("ivaEjecutado")

                        ' The equipment's sums are already in the KIT header, so its money cells
                        ' now hold -5, the same value written into the activity rows.
                        t_dtt.Rows(t_int_indiceItemEquipo)("valorUnitarioPlaneado") = -5
                        t_dtt.Rows(t_int_indiceItemEquipo)("subtotalPlaneado") = -5
                        t_dtt.Rows(t_int_indiceItemEquipo)("ivaPlaneado") = -5
                        t_dtt.Rows(t_int_indiceItemEquipo)("totalPlaneado") = -5
                        t_dtt.Rows(t_int_indiceItemEquipo)("valorUnitarioEjecutado") = -5
                        t_dtt.Rows(t_int_indiceItemEquipo)("subtotalEjecutado") = -5
                        t_dtt.Rows(t_int_indiceItemEquipo)("ivaEjecutado") = -5
                        t_dtt.Rows(t_int_indiceItemEquipo)("totalEjecutado") = -5

                    End If

                    ' Reads the KIT-activity children of the same equipment, whether or not an
                    ' equipment row was written above, to set the header's points.
                    t_dtv.RowFilter = "id_itemDocumento_superior=" & t_dtr_equipo("id") & " and id_tipocatalogo=" & enu_tipoCatalogo.kitActividades
                    For Each r As DataRow In t_dtv.ToTable.Rows
                        t_dtt.Rows(t_int_indiceItemKIT)("puntos") = r("cantidadPlaneado") 'esto se iguala porque en esta or cada kit solo puede venir una vez
                    Next

                Next
            Next

        End Sub

        ''' <summary>
        ''' Writes one header row per top-level additional-equipment item (5-space indent,
        ''' id_catalogo 1). Into it go the item-type rows two levels below, the children of its
        ''' children. Planned money is multiplied by the factor and executed money is not, and unit
        ''' values are recomputed after each addition. KIT-activity grandchildren add their planned
        ''' quantity to "puntos" instead. Only item-type grandchildren are recorded as placed.
        ''' </summary>
        Private Sub s_ordenarEquiposAdicionales(ByRef t_dtt As DataTable, ByRef p_dtt As DataTable, ByRef t_intV_itemsInsertados As ArrayList, ByVal t_int As Integer, ByVal p_dbl_porcentaje As Double)
            Dim t_dtv As New DataView(p_dtt)
            Dim t_dtr_aux, t_dtr_aux2 As DataRow
            Dim t_dbl_porcentaje As Double
            Dim t_dtt_equipos, t_dtt_aux, t_dtt_detalle As DataTable
            Dim t_str_nombre_subtipoCatalogo As String = New cat_subtipoCatalogo(t_int, -1).a_str_subtipoCatalogo

            t_dtv.RowFilter = "id_subtipoCatalogo=" & t_int & " and id_itemDocumento_superior=0 and id_catalogo=0"
            t_dtt_equipos = t_dtv.ToTable.Copy

            Dim t_rowAux As DataRow
            Dim t_int_idx_item_nuevo As Integer
            For Each t_dtr As DataRow In t_dtt_equipos.Rows
                t_rowAux = t_dtt.NewRow
                t_rowAux("id") = t_dtr("id")
                t_rowAux("id_catalogo") = 1
                t_rowAux("itemDocumento") = "     " & t_dtr("itemDocumento")
                t_rowAux("id_subtipoCatalogo") = t_str_nombre_subtipoCatalogo
                t_rowAux("cantidadPlaneado") = 0
                t_rowAux("ivaPlaneado") = 0
                t_rowAux("subtotalPlaneado") = 0
                t_rowAux("valorUnitarioPlaneado") = 0
                t_rowAux("totalPlaneado") = 0
                t_rowAux("cantidadEjecutado") = 0
                t_rowAux("ivaEjecutado") = 0
                t_rowAux("subtotalEjecutado") = 0
                t_rowAux("valorUnitarioEjecutado") = 0
                t_rowAux("totalEjecutado") = 0
                t_dtt.Rows.Add(t_rowAux)
                t_int_idx_item_nuevo = t_dtt.Rows.Count - 1

                ' The filter is reassigned at each level, so each level is copied to a table
                ' before it is iterated.
                t_dtv.RowFilter = "id_itemDocumento_superior=" & t_dtr("id")
                t_dtt_aux = t_dtv.ToTable.Copy
                For Each t_dtr_aux In t_dtt_aux.Rows
                    t_dtv.RowFilter = "id_itemDocumento_superior=" & t_dtr_aux("id")
                    t_dtt_detalle = t_dtv.ToTable.Copy
                    For Each t_dtr_aux2 In t_dtt_detalle.Rows
                        If t_dtr_aux2("id_tipocatalogo") = enu_tipoCatalogo.itemDocumento Then
                            t_dbl_porcentaje = p_dbl_porcentaje
                            t_intV_itemsInsertados.Add(t_dtr_aux2("id"))
                            ' catalogo_codigo ends up holding the code of the last item-type
                            ' grandchild visited.
                            t_dtt.Rows(t_int_idx_item_nuevo)("catalogo_codigo") = t_dtr_aux2("catalogo_codigo")
                            t_dtt.Rows(t_int_idx_item_nuevo)("cantidadPlaneado") += t_dtr_aux2("cantidadPlaneado")
                            t_dtt.Rows(t_int_idx_item_nuevo)("ivaPlaneado") += t_dtr_aux2("ivaPlaneado") * t_dbl_porcentaje
                            t_dtt.Rows(t_int_idx_item_nuevo)("subtotalPlaneado") += t_dtr_aux2("subtotalPlaneado") * t_dbl_porcentaje
                            ' The divisor falls back to 1 while the running quantity is 0.
                            ' Example: subtotals 115 and 230 over quantities 1 and 2 give 345 / 3
                            ' = 115.
                            t_dtt.Rows(t_int_idx_item_nuevo)("valorUnitarioPlaneado") = t_dtt.Rows(t_int_idx_item_nuevo)("subtotalPlaneado") / IIf(t_dtt.Rows(t_int_idx_item_nuevo)("cantidadPlaneado") = 0, 1, t_dtt.Rows(t_int_idx_item_nuevo)("cantidadPlaneado"))
                            t_dtt.Rows(t_int_idx_item_nuevo)("totalPlaneado") += t_dtr_aux2("totalPlaneado") * t_dbl_porcentaje
                            t_dtt.Rows(t_int_idx_item_nuevo)("cantidadEjecutado") += t_dtr_aux2("cantidadEjecutado")
                            t_dtt.Rows(t_int_idx_item_nuevo)("ivaEjecutado") += t_dtr_aux2("ivaEjecutado")
                            t_dtt.Rows(t_int_idx_item_nuevo)("subtotalEjecutado") += t_dtr_aux2("subtotalEjecutado")
                            t_dtt.Rows(t_int_idx_item_nuevo)("valorUnitarioEjecutado") = t_dtt.Rows(t_int_idx_item_nuevo)("subtotalEjecutado") / IIf(t_dtt.Rows(t_int_idx_item_nuevo)("cantidadEjecutado") = 0, 1, t_dtt.Rows(t_int_idx_item_nuevo)("cantidadEjecutado"))
                            t_dtt.Rows(t_int_idx_item_nuevo)("totalEjecutado") += t_dtr_aux2("totalEjecutado")
                        ElseIf t_dtr_aux2("id_tipocatalogo") = enu_tipoCatalogo.kitActividades Then
                            t_dtt.Rows(t_int_idx_item_nuevo)("puntos") += t_dtr_aux2("cantidadPlaneado")
                        End If
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' Groups the subtipo's rows not yet placed by id_catalogo and writes one row per catalog,
        ''' named after the catalog, indented 5 spaces, with id 0. Quantities and money are summed,
        ''' total is subtotal plus IVA, and planned money of item-type rows takes the factor.
        ''' Example with factor 1: quantities 2 and 3, subtotals 100 and 150, IVA 19 and 28.5 give
        ''' quantity 5, unit 50, IVA 47.5 and total 297.5. Points are set from a KIT-activity row,
        ''' not added, so the last one wins.
        ''' </summary>
        Private Sub s_ordenarOtrosTiposCatalogo(ByRef t_dtt As DataTable, ByRef p_dtt As DataTable, ByRef t_intV_itemsInsertados As ArrayList, ByVal t_int As Integer, ByVal p_dbl_porcentaje As Double)
            Dim t_str_nombre_subtipoCatalogo As String = New cat_subtipoCatalogo(t_int, -1).a_str_subtipoCatalogo
            Dim t_dtt_aux As DataTable
            Dim t_dtv_aux As New DataView(p_dtt)
            Dim t_dtr As DataRow
            Dim t_int_id_catalogo_aux As Integer = 0
            Dim t_intV_itemsInsertadosNuevos As New ArrayList
            Dim t_dbl_porcentaje As Double

            t_dtv_aux.RowFilter = "id_subtipoCatalogo=" & t_int
            ' Sorting by id_catalogo puts equal ids next to each other, so comparing with the
            ' previous id below is enough to list each catalog once.
            t_dtv_aux.Sort = "id_catalogo"

            t_dtt_aux = t_dtv_aux.ToTable.Copy
            Dim t_dtr_aux As DataRow
            Dim t_cat As cat_catalogo
            For Each t_dtr_aux In t_dtt_aux.Rows
                If Not t_intV_itemsInsertados.Contains(t_dtr_aux("id")) Then
                    ' Rows with id_catalogo 0 or less never start a group.
                    If t_dtr_aux("id_catalogo") > 0 And t_dtr_aux("id_catalogo") <> t_int_id_catalogo_aux Then
                        t_intV_itemsInsertadosNuevos.Add(t_dtr_aux("id_catalogo"))
                        t_int_id_catalogo_aux = t_dtr_aux("id_catalogo")
                    End If
                End If
            Next

            For Each item As Integer In t_intV_itemsInsertadosNuevos
                t_int_id_catalogo_aux = item
                t_dtv_aux.RowFilter = "id_subtipoCatalogo=" & t_int & " and id_catalogo=" & t_int_id_catalogo_aux
                t_dtt_aux = t_dtv_aux.ToTable.Copy
                ' Each catalog in the list had at least one row not yet placed, so every row
                ' written here receives at least one addition below.
                t_dtr_aux = t_dtt.NewRow
                t_cat = New cat_catalogo(t_int_id_catalogo_aux, -1)
                t_dtr_aux("id") = 0
                t_dtr_aux("id_catalogo") = t_int_id_catalogo_aux
                t_dtr_aux("itemDocumento") = "     " & t_cat.a_str_catalogo
                t_dtr_aux("cantidadPlaneado") = 0
                t_dtr_aux("subtotalPlaneado") = 0
                t_dtr_aux("ivaPlaneado") = 0
                t_dtr_aux("valorUnitarioPlaneado") = 0
                t_dtr_aux("totalPlaneado") = 0
                t_dtr_aux("cantidadEjecutado") = 0
                t_dtr_aux("subtotalEjecutado") = 0
                t_dtr_aux("ivaEjecutado") = 0
                t_dtr_aux("valorUnitarioEjecutado") = 0
                t_dtr_aux("totalEjecutado") = 0
                t_dtr_aux("id_subtipoCatalogo") = t_str_nombre_subtipoCatalogo
                For Each t_dtr In t_dtt_aux.Rows
                    ' The factor applies only to itemDocumento-type rows; every other type uses 1.
                    t_dbl_porcentaje = IIf(t_dtr("id_tipocatalogo") = enu_tipoCatalogo.itemDocumento, p_dbl_porcentaje, 1)
                    If Not t_intV_itemsInsertados.Contains(t_dtr("id")) Then
                        t_dtr_aux("catalogo_codigo") = t_dtr("catalogo_codigo")
                        t_dtr_aux("cantidadPlaneado") += t_dtr("cantidadPlaneado")
                        t_dtr_aux("ivaPlaneado") += t_dtr("ivaPlaneado") * t_dbl_porcentaje
                        t_dtr_aux("subtotalPlaneado") += t_dtr("subtotalPlaneado") * t_dbl_porcentaje
                        t_dtr_aux("valorUnitarioPlaneado") = t_dtr_aux("subtotalPlaneado") / IIf(t_dtr_aux("cantidadPlaneado") = 0, 1, t_dtr_aux("cantidadPlaneado"))
                        t_dtr_aux("totalPlaneado") = t_dtr_aux("subtotalPlaneado") + t_dtr_aux("ivaPlaneado")
                        t_dtr_aux("cantidadEjecutado") += t_dtr("cantidadEjecutado")
                        t_dtr_aux("ivaEjecutado") += t_dtr("ivaEjecutado")
                        t_dtr_aux("subtotalEjecutado") += t_dtr("subtotalEjecutado")
                        t_dtr_aux("valorUnitarioEjecutado") = t_dtr_aux("subtotalEjecutado") / IIf(t_dtr_aux("cantidadEjecutado") = 0, 1, t_dtr_aux("cantidadEjecutado"))
                        t_dtr_aux("totalEjecutado") = t_dtr_aux("subtotalEjecutado") + t_dtr_aux("ivaEjecutado")
                        If t_dtr("id_tipocatalogo") = enu_tipoCatalogo.kitActividades Then
                            t_dtr_aux("puntos") = t_dtr("cantidadPlaneado")
                        End If
                    End If
                Next
                t_dtt.Rows.Add(t_dtr_aux)
            Next
        End Sub

        ''' <summary>
        ''' Looks up standard points in two steps over the shared detail view. First it finds the
        ''' subtipo-12 tempario that contains the catalog. Then, in that tempario, it takes the
        ''' first detail whose catalog subtipo is in p_str_subtipoActividad and returns its
        ''' cantidadEstandar. Either step finding nothing returns 0. Each call overwrites the view's
        ''' RowFilter, so callers must not rely on an earlier filter.
        ''' </summary>
        Private Function f_int_puntosXCatalogo(ByRef t_dtv_detalleTempario As DataView, ByVal p_int_idCatalogo As Integer, ByVal p_str_subtipoActividad As String) As Integer
            Dim t_int_itemDetalleTempario As Integer
            t_dtv_detalleTempario.RowFilter = "id_catalogo=" & p_int_idCatalogo & " and cat_catalogo_tempario_id_subtipocatalogo=" & 12
            Dim t_dtt_aux As DataTable = t_dtv_detalleTempario.ToTable
            If t_dtt_aux.Rows.Count > 0 Then
                t_int_itemDetalleTempario = t_dtt_aux.Rows(0)("id_catalogo.tempario")
                t_dtv_detalleTempario.RowFilter = "id_catalogo.tempario=" & t_int_itemDetalleTempario & " and cat_catalogo_id_subtipoCatalogo in(" & p_str_subtipoActividad & ")"
                t_dtt_aux = t_dtv_detalleTempario.ToTable
                If t_dtt_aux.Rows.Count > 0 Then
                    Return t_dtt_aux.Rows(0)("cantidadEstandar")
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Reads the report's first indicator code, of the form "&lt;type&gt;_&lt;unit&gt;", and
        ''' returns the part before the first underscore as an Integer, so "2_km" gives 2. A
        ''' missing, null or empty code gives 0, and a first part that is not a number throws on
        ''' conversion.
        ''' </summary>
        Public Shared Function f_int_tipoPlantilla(ByVal p_int_idReporte As Integer, ByVal p_str_eid As String) As Integer
            Dim t_dtt As DataTable = rep_indicador.f_dttrep_indicadores("id_reporte=" & p_int_idReporte, "", "indicador_codigo", p_str_eid)
            If t_dtt.Rows.Count > 0 Then
                If Not TypeOf t_dtt.Rows(0)("indicador_codigo") Is DBNull AndAlso t_dtt.Rows(0)("indicador_codigo") <> "" Then
                    Dim t_str() As String
                    t_str = t_dtt.Rows(0)("indicador_codigo").ToString.Split("_")
                    Return t_str(0)
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Function
        ''' <summary>
        ''' Returns the second underscore-separated part of the same code, so "2_km" gives "km". A
        ''' missing, null or empty code gives "". A code with no underscore has no second part, so
        ''' t_str(1) throws IndexOutOfRangeException.
        ''' </summary>
        Public Shared Function f_str_unidadIndicador(ByVal p_int_idReporte As Integer, ByVal p_str_eid As String) As String
            Dim t_dtt As DataTable = rep_indicador.f_dttrep_indicadores("id_reporte=" & p_int_idReporte, "", "indicador_codigo", p_str_eid)
            If t_dtt.Rows.Count > 0 Then
                If Not TypeOf t_dtt.Rows(0)("indicador_codigo") Is DBNull AndAlso t_dtt.Rows(0)("indicador_codigo") <> "" Then
                    Dim t_str() As String
                    t_str = t_dtt.Rows(0)("indicador_codigo").ToString.Split("_")
                    Return t_str(1)
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Builds chart data for a report. With no report code it returns a one-row table with
        ''' serie1 "#Error" and valor 0. Otherwise it runs the count query and shapes the result by
        ''' template type. Type 0 returns an empty table, type 1 trims labels and cuts to the top
        ''' series, type 2 adds percentages, and any other value passes the per-period table
        ''' through. Finally the Y axis is scaled and values rounded, and p_str_tituloY may receive
        ''' the scale divisor.
        ''' </summary>
        Public Shared Function f_dtt_establecerSeries(ByVal p_int_idReporte As Integer, ByVal p_filtro As ArrayList, ByVal p_str_tipoGrafico As String, ByVal p_int_top As Integer, ByRef p_str_tituloY As String, ByVal p_eid As String) As DataTable
            Dim t_obj_reporte As New rep_reporte(p_int_idReporte, -1)
            Dim t_dtt_seriesCantidad, t_dtt_series, t_dtt_dinamico As DataTable
            Dim t_dtt_total As DataTable
            Dim t_dtr As DataRow
            Dim t_dbl_total As Double
            Dim t_bol_esGrafico As Boolean
            If t_obj_reporte.a_str_reporte_codigo = "" Then
                'Si no hay una plantilla, no hay una consulta a ejecutar
                Dim t_dtt_error As New DataTable
                t_dtt_error.Columns.Add("valor")
                t_dtt_error.Columns.Add("periodo")
                t_dtt_error.Columns.Add("serie1")
                Dim t_dtr_error As DataRow = t_dtt_error.NewRow
                t_dtr_error("serie1") = "#Error"
                t_dtr_error("valor") = 0
                t_dtt_error.Rows.Add(t_dtr_error)
                Return t_dtt_error
            End If
            ' Index 0 is the per-period table and index 1 the per-series table. A third table,
            ' when present, carries an overall "total".
            Dim t_datatables As DataTableCollection = rep_reporte.f_dttReportes_conteo(t_obj_reporte.a_str_reporte_codigo, p_filtro, p_eid)
            t_dtt_seriesCantidad = t_datatables(0)
            t_dtt_series = t_datatables(1)
            t_dtt_total = New DataTable
            If t_datatables.Count = 3 Then
                t_dtt_total = t_datatables(2)
            End If
            t_dtt_dinamico = Nothing
            Dim t_int_tipoPlantilla As Integer = f_int_tipoPlantilla(p_int_idReporte, p_eid)

            ' Type 0 means the indicator code was missing or empty; the count query above has
            ' already run by this point.
            If t_int_tipoPlantilla = 0 Then Return New DataTable
            ' For template types 1 and 2, the per-period table (index 0) is used when it has more
            ' than one row and the chart type is "lineas" or blank. Otherwise the per-series table
            ' (index 1) is used. Type 3 always presents the per-period table.
            t_bol_esGrafico = t_int_tipoPlantilla <> 3 And t_dtt_seriesCantidad.Rows.Count > 1 And (p_str_tipoGrafico = "lineas" Or p_str_tipoGrafico = "")

            t_dbl_total = 0
            If t_int_tipoPlantilla = 1 Then
                'La instruccion no devuelve un valor agregado, solamente se presenta uno por cada serie
                If t_bol_esGrafico Then
                    t_dtt_seriesCantidad = f_dtt_validarEtiqueta(t_dtt_seriesCantidad)
                    t_dtt_dinamico = f_dtt_efectuarTOP(t_dtt_seriesCantidad, t_dtt_series, p_int_top, False)
                Else
                    t_dtt_series = f_dtt_validarEtiqueta(t_dtt_series)
                    t_dtt_dinamico = f_dtt_efectuarTOP(t_dtt_series, t_dtt_series, p_int_top, False)
                End If
                ' The overall total goes only into the first row of the result.
                If t_dtt_dinamico.Rows.Count > 0 And t_dtt_total.Rows.Count > 0 Then
                    t_dtt_dinamico.Columns.Add("total", GetType(Double)) : t_dtt_dinamico.Rows(0)("total") = t_dtt_total.Rows(0)("total")
                End If
            ElseIf t_int_tipoPlantilla = 2 Then
                'Esta instruccion devuelve un valor agregado, se presenta en porcentaje
                If t_bol_esGrafico Then 'Series de tiempo
                    t_dtt_seriesCantidad.Columns.Add("porcentaje", GetType(Double))
                    t_dtt_seriesCantidad.Columns.Add("total", GetType(Double))
                    t_dtt_seriesCantidad = f_dtt_validarEtiqueta(t_dtt_seriesCantidad)
                    t_dtt_seriesCantidad = f_dtt_efectuarTOP(t_dtt_seriesCantidad, t_dtt_series, p_int_top, False)
                Else
                    t_dtt_series.Columns.Add("porcentaje", GetType(Double))
                    t_dtt_series.Columns.Add("total", GetType(Double))
                    t_dtt_series = f_dtt_validarEtiqueta(t_dtt_series)
                    ' Passing true adds an "Otros" row that sums the series cut by the top limit,
                    ' so the percentages below cover the kept series plus Otros.
                    t_dtt_seriesCantidad = f_dtt_efectuarTOP(t_dtt_series, t_dtt_series, p_int_top, True)
                    For Each t_dtr In t_dtt_seriesCantidad.Rows
                        t_dbl_total += t_dtr("valor")
                    Next
                    ' Each percent is a value over the sum of all rows, Otros included. Example:
                    ' 50, 30 and 20 give 50, 30 and 20 percent with a total of 100. If the values
                    ' sum to 0, the Double division gives NaN or infinity rather than an
                    ' exception.
                    For Each t_dtr In t_dtt_seriesCantidad.Rows
                        t_dtr("porcentaje") = (t_dtr("valor") / t_dbl_total) * 100
                        t_dtr("total") = t_dbl_total
                    Next
                End If
                t_dtt_dinamico = t_dtt_seriesCantidad
            Else
                'La instruccion no obedece a un indicador se presenta el resultado por serie-tiempo
                t_dtt_dinamico = t_dtt_seriesCantidad
            End If
            ' The result of every branch above goes through the same scaling and rounding step.
            t_dtt_dinamico = f_dtt_establecerEJEY(t_dtt_dinamico, p_str_tituloY)
            Return t_dtt_dinamico
        End Function
        ''' <summary>
        ''' Adds "valores" and picks a divisor from the smallest positive "valor": the largest power
        ''' of 1000 strictly below it. When that divisor exceeds 1, valor, valores and a numeric
        ''' total are divided by it, and p_str_tituloY receives the divisor as text; otherwise
        ''' valores copies valor. With no positive value, "valores" stays empty and nothing is
        ''' scaled. Because the divisor is below the smallest positive value, no positive value
        ''' drops to 1 or less.
        ''' </summary>
        Private Shared Function f_dtt_establecerEJEY(ByVal p_dtt As DataTable, ByRef p_str_tituloY As String) As DataTable
            Dim t_dtv As DataView
            Dim t_dbl_valor, t_dbl_divisor As Double
            Dim t_dtr As DataRow
            If p_dtt IsNot Nothing Then
                p_dtt.Columns.Add("valores", GetType(Double))
                t_dtv = New DataView(p_dtt)
                t_dtv.RowFilter = "valor>0"
                t_dtv.Sort = "valor"
                t_dbl_valor = 0
                If t_dtv.Count > 0 Then
                    If Double.TryParse(t_dtv(0)("valor"), t_dbl_valor) Then
                        t_dbl_divisor = 1
                        ' Example: a smallest value of 2,500,000 walks 1, 1000, 1,000,000 and
                        ' 1,000,000,000, stops, and steps back to 1,000,000, so values are shown
                        ' in millions. Exactly 1,000,000 stops at 1,000,000 and steps back to
                        ' 1000. A value of 500 steps back to 1, which leaves values unscaled.
                        While t_dbl_divisor < t_dbl_valor
                            t_dbl_divisor *= 1000
                        End While
                        t_dbl_divisor = t_dbl_divisor / 1000
                        If t_dbl_divisor > 1 Then
                            p_str_tituloY = t_dbl_divisor
                            For Each t_dtr In p_dtt.Rows
                                t_dtr("valores") = CDbl(t_dtr("valor")) / t_dbl_divisor
                                t_dtr("valor") = CDbl(t_dtr("valor") / t_dbl_divisor)
                                If p_dtt.Columns.Contains("total") Then
                                    If t_dtr("total").ToString <> System.DBNull.Value.ToString AndAlso Miscelanea.EsNumero(t_dtr("total")) Then t_dtr("total") = CDbl(t_dtr("total")) / t_dbl_divisor
                                End If
                            Next
                        Else
                            For Each t_dtr In p_dtt.Rows
                                t_dtr("valores") = CDbl(t_dtr("valor"))
                            Next
                        End If
                    End If
                End If
            End If
            ' Rounding runs after scaling, so the decimal count applies to the numbers as
            ' displayed.
            p_dtt = f_dtt_establecerValoresDecimales(p_dtt)
            Return p_dtt
        End Function

        ''' <summary>
        ''' Caps labels at 15 characters. An existing "etiqueta" column is truncated in place;
        ''' otherwise one is added and filled from serie1. Example: a 20-character series name keeps
        ''' its first 15 characters.
        ''' </summary>
        Private Shared Function f_dtt_validarEtiqueta(ByVal p_dtt As DataTable) As DataTable
            Dim t_dtr As DataRow
            If p_dtt.Columns.Contains("etiqueta") Then
                For Each t_dtr In p_dtt.Rows
                    If t_dtr("etiqueta").ToString.Length > 15 Then t_dtr("etiqueta") = t_dtr("etiqueta").ToString.Substring(0, 15)
                Next
            Else
                p_dtt.Columns.Add("etiqueta", GetType(String))
                For Each t_dtr In p_dtt.Rows
                    If t_dtr("serie1").ToString.Length > 15 Then
                        t_dtr("etiqueta") = t_dtr("serie1").ToString.Substring(0, 15)
                    Else
                        t_dtr("etiqueta") = t_dtr("serie1")
                    End If
                Next
            End If
            Return p_dtt
        End Function
        ''' <summary>
        ''' Keeps the first p_int_top series of p_dtt_serie by position and deletes from
        ''' p_dtt_tiempo every row whose serie1 is one of the later ones. With p_bol_calculaOtros,
        ''' an "Otros" row is appended and the deleted values are added to it. A top of 0, or fewer
        ''' series rows than the top, returns the table unchanged. Example: values 50, 30, 15 and 5
        ''' with a top of 2 keep the first two and give Otros = 20; with exactly 2 series, Otros is
        ''' added with 0.
        ''' </summary>
        Private Shared Function f_dtt_efectuarTOP(ByRef p_dtt_tiempo As DataTable, ByRef p_dtt_serie As DataTable, ByVal p_int_top As Integer, ByVal p_bol_calculaOtros As Boolean) As DataTable
            Dim t_int As Integer
            Dim t_dtr_otros, t_dtr As DataRow
            Dim t_intV_series As ArrayList
            If p_int_top = 0 Then Return p_dtt_tiempo
            If p_dtt_serie.Rows.Count < p_int_top Then Return p_dtt_tiempo
            t_intV_series = New ArrayList
            'Obtenemos las series con valor agrecagado maximo
            For t_int = p_int_top To p_dtt_serie.Rows.Count - 1
                t_intV_series.Add(p_dtt_serie.Rows(t_int)("serie1"))
            Next
            ' The series list is built before this row is added, which matters when both arguments
            ' are the same table.
            If p_bol_calculaOtros Then
                t_dtr_otros = p_dtt_tiempo.NewRow
                t_dtr_otros("serie1") = "Otros"
                t_dtr_otros("etiqueta") = "Otros"
                t_dtr_otros("valor") = 0
                p_dtt_tiempo.Rows.Add(t_dtr_otros)
            End If
            t_int = 0
            ' The index advances only when no row was removed, because Remove shifts the next row
            ' into the current position. The Otros row stays last, so Rows(Count - 1) keeps
            ' reaching it.
            While t_int < p_dtt_tiempo.Rows.Count
                t_dtr = p_dtt_tiempo.Rows(t_int)
                If t_intV_series.Contains(t_dtr("serie1")) Then
                    If p_bol_calculaOtros Then
                        t_dtr_otros = p_dtt_tiempo.Rows.Item(p_dtt_tiempo.Rows.Count - 1)
                        t_dtr_otros("valor") += t_dtr("valor")
                    End If
                    p_dtt_tiempo.Rows.Remove(t_dtr)
                Else
                    t_int += 1
                End If
            End While
            Return p_dtt_tiempo
        End Function
        ''' <summary>
        ''' Rounds valor, valores and, when present, total to the number of decimals in the general
        ''' parameter decimalesFloat, or to 2 when that parameter is not a number. Math.Round rounds
        ''' half to even by default, so 2.125 with 2 decimals gives 2.12. Null cells are skipped.
        ''' The "valores" column must exist; f_dtt_establecerEJEY adds it before calling.
        ''' </summary>
        Private Shared Function f_dtt_establecerValoresDecimales(ByVal p_dtt As DataTable) As DataTable
            Dim t_int_numDecimales As Integer = 2
            Dim t_str_decimales As String = Aplicacion.f_str_parametroGeneral("decimalesFloat", "general", "01")
            If Miscelanea.EsNumero(t_str_decimales) Then t_int_numDecimales = CInt(t_str_decimales)
            For Each t_dtr As DataRow In p_dtt.Rows
                ' Passing the cell as the ByRef argument of TryParse writes the parsed Double back
                ' into the cell before it is rounded.
                If t_dtr("valor").ToString <> DBNull.Value.ToString AndAlso Double.TryParse(t_dtr("valor"), t_dtr("valor")) Then
                    t_dtr("valor") = Math.Round(CDbl(t_dtr("valor")), t_int_numDecimales)
                End If
                If t_dtr("valores").ToString <> DBNull.Value.ToString AndAlso Double.TryParse(t_dtr("valores"), t_dtr("valores")) Then
                    t_dtr("valores") = Math.Round(CDbl(t_dtr("valores")), t_int_numDecimales)
                End If
                If p_dtt.Columns.Contains("total") AndAlso t_dtr("total").ToString <> DBNull.Value.ToString AndAlso Double.TryParse(t_dtr("total"), t_dtr("total")) Then
                    t_dtr("total") = Math.Round(CDbl(t_dtr("total")), t_int_numDecimales)
                End If
            Next
            Return p_dtt
        End Function
    End Class
End Namespace
