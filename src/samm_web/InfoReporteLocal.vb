' Wraps a report definition and its list of filter fields so that a web page can render the report
' locally. It works out the report kind, the RDLC template path, the export file name, the default
' options and the data tables the template binds to. The constructor first prunes a duplicate id
' filter and then classifies the report. Classifying also loads the indicator rows, which the
' indicator id, the chart series and the indicator data source reuse later. Callers set the
' physical path, and optionally the template and top count, before reading a_str_pathRdl or
' calling f_dttV_dataSources. When a data origin fails, its message is appended to
' a_str_errorEjecucionOrigenes and loading stops.
Imports capadatos.samm_datos
Imports samm_logica

Namespace samm_web
    Public Class InfoReporteLocal
        ''' <summary>
        ''' Report definition that supplies the id, code, title, format flag and the eid value
        ''' passed to every data call.
        ''' </summary>
        Dim m_obj_repReporte As rep_reporte
        ''' <summary>
        ''' Holds the caller's own ArrayList of rep_campoReporte items, so the id removal done in
        ''' the constructor also changes the caller's list.
        ''' </summary>
        Dim m_objV_filtros As ArrayList

        Dim m_enu_tipoReporte As enu_tipoReporte
        ''' <summary>
        ''' Set to "1" in the constructor and not changed elsewhere in this class; it is passed as
        ''' the unit conversion to the chart series.
        ''' </summary>
        Dim m_str_unidadConversion As String
        ''' <summary>
        ''' Kept as text and converted with CInt in f_dtt_grafico: an empty value means a top of 10,
        ''' and non-numeric text makes CInt throw.
        ''' </summary>
        Dim m_str_topIndicador As String
        ''' <summary>
        ''' Base of every template path, set only through a_str_pathFisico; if it is never set, the
        ''' returned path simply starts at /reportes.
        ''' </summary>
        Dim m_str_pathFisico As String
        Dim m_str_plantillaIndicador As String
        ''' <summary>
        ''' Filled by f_enu_tipoReporte during construction; having any rows is what marks the
        ''' report as an indicator.
        ''' </summary>
        Dim m_dtt_indicador As DataTable
        ''' <summary>
        ''' Accumulates one message per failing origin, followed by " - SP: " and the origin name.
        ''' </summary>
        Dim m_str_errorEjecucionOrigenes As String

        Public ReadOnly Property a_int_idReporte() As Integer
            Get
                Return m_obj_repReporte.a_int_id
            End Get
        End Property

        Public ReadOnly Property a_objV_filtros() As ArrayList
            Get
                Return m_objV_filtros
            End Get
        End Property

        Public ReadOnly Property a_int_idIndicador() As Integer
            Get
                If m_dtt_indicador.Rows.Count > 0 Then
                    Return CType(m_dtt_indicador.Rows(0).Item("id"), Integer)
                Else
                    Return 0
                End If
            End Get
        End Property

        Public ReadOnly Property a_str_errorEjecucionOrigenes() As String
            Get
                Return m_str_errorEjecucionOrigenes
            End Get
        End Property

        Public ReadOnly Property a_str_unidadConversion() As String
            Get
                Return m_str_unidadConversion
            End Get
        End Property

        Public ReadOnly Property a_enu_tipoReporte() As enu_tipoReporte
            Get
                Return m_enu_tipoReporte
            End Get
        End Property

        Public Property a_str_topIndicador() As String
            Get
                Return m_str_topIndicador
            End Get
            Set(ByVal Value As String)
                m_str_topIndicador = Value
            End Set
        End Property

        Public WriteOnly Property a_str_pathFisico() As String
            Set(ByVal Value As String)
                m_str_pathFisico = Value
            End Set
        End Property

        Public Property a_str_plantillaIndicador() As String
            Get
                Return m_str_plantillaIndicador
            End Get
            Set(ByVal Value As String)
                m_str_plantillaIndicador = Value
            End Set
        End Property

        Public ReadOnly Property a_str_pathRdl() As String
            Get
                ' Indicator reports pick their template under /reportes/indicador, and every other
                ' kind is named after its report code.
                If m_enu_tipoReporte = enu_tipoReporte.indicador Then
                    Dim p_int_tipoPlantilla As Integer

                    If m_str_plantillaIndicador = "" Then
                        ' With no explicit template, RFI gives a layout number: 3 maps to
                        ' columnas3.rdlc and any other number N maps to linesN, so 2 gives
                        ' /reportes/indicador/lineas2.rdlc.
                        p_int_tipoPlantilla = reportes.samm_logica.RFI.f_int_tipoPlantilla(m_obj_repReporte.a_int_id, m_obj_repReporte.f_str_getEid)
                        If p_int_tipoPlantilla = 3 Then Return m_str_pathFisico & "/reportes/indicador/columnas3.rdlc"
                        Return m_str_pathFisico & "/reportes/indicador/lineas" & p_int_tipoPlantilla & ".rdlc"
                    Else
                        ' An explicit template such as "barras1" gives
                        ' /reportes/indicador/barras1.rdlc; f_dtt_grafico uses the same value,
                        ' minus its last character, as the chart type.
                        Return m_str_pathFisico & "/reportes/indicador/" & m_str_plantillaIndicador & ".rdlc"
                    End If
                Else
                    Return m_str_pathFisico & "/reportes/" & m_obj_repReporte.a_str_reporte_codigo & ".rdlc"
                End If
            End Get
        End Property

        Public ReadOnly Property a_str_nombreReporte() As String
            Get
                Dim p_str_repReporte As String = ""
                Dim p_str_valor As String
                Dim p_int_idArchivoPDF As Integer
                Dim p_obj_campoReporte As rep_campoReporte
                Dim p_int_valor As Integer
                Dim p_dtt_arch As DataTable

                ' Fallback name: the report title with spaces replaced by underscores, so "Ventas
                ' Mes" becomes "Ventas_Mes".
                p_str_valor = m_obj_repReporte.a_str_reporte.Replace(" ", "_")
                p_dtt_arch = Nothing
                ' Chooses the stored procedure: a campoReporte whose table starts with doc_ and
                ' whose name starts with id means the filter value is treated as a document id.
                Dim p_dtt_campoReporte As DataTable = rep_campoReporte.f_dttrep_campoReportes("id_reporte=" & m_obj_repReporte.a_int_id & " and tabla like 'doc_%'  and camporeporte like 'id%' ", "", "id", "")
                If p_dtt_campoReporte.Rows.Count > 0 Then
                    ' Every filter named id (case-insensitive here) triggers one call, and each
                    ' result overwrites the previous one, so with several id filters the last one
                    ' wins; the value is converted implicitly to Integer, so non-numeric text
                    ' throws.
                    For Each p_obj_campoReporte In m_objV_filtros
                        If String.Compare(p_obj_campoReporte.a_str_campoReporte, "id", True) = 0 Then
                            p_int_idArchivoPDF = p_obj_campoReporte.getA_str_valor
                            p_dtt_arch = tablas.f_dtt_ejecutarcomando("exec _nombreArchivoExportar " & p_int_idArchivoPDF & "")
                        End If
                    Next
                Else
                    For Each p_obj_campoReporte In m_objV_filtros
                        If String.Compare(p_obj_campoReporte.a_str_campoReporte, "id", True) = 0 Then
                            p_int_valor = p_obj_campoReporte.getA_str_valor
                            ' Otherwise the procedure receives both the report id and the filter
                            ' value.
                            p_dtt_arch = tablas.f_dtt_ejecutarcomando("exec _nombreReporteArchivoExportar " & m_obj_repReporte.a_int_id & "," & p_int_valor & "")
                        End If
                    Next
                End If

                If Not IsNothing(p_dtt_arch) AndAlso p_dtt_arch.Rows.Count > 0 Then
                    ' Only the last returned row's nombrePDF is used.
                    Dim p_dtr_fila As DataRow = p_dtt_arch.Rows(p_dtt_arch.Rows.Count - 1)
                    p_str_repReporte = p_dtr_fila.Item("nombrePDF")

                    Return p_str_repReporte
                Else
                    Return p_str_valor
                End If
            End Get
        End Property

        Public ReadOnly Property a_str_tituloReporte() As String
            Get
                Return m_obj_repReporte.a_str_reporte
            End Get
        End Property

        Public ReadOnly Property a_str_opcionesDefecto() As String
            Get
                Dim p_dtt_opcionReportes As DataTable = rep_opcionReporte.f_dttrep_opcionReportes("id_reporte=" & a_int_idReporte, "", _
                                                                                                "id, opcionReporte, opcionReporte_codigo,defecto", _
                                                                                                m_obj_repReporte.f_str_getEid)
                Dim p_str_opciones As String = ""

                For Each p_dtr_fila As DataRow In p_dtt_opcionReportes.Rows
                    ' Only options flagged as default are kept, each written as code.name after a
                    ' leading pipe.
                    If CType(p_dtr_fila.Item("defecto"), Boolean) = True Then
                        p_str_opciones &= "|" & p_dtr_fila.Item("opcionreporte_codigo") & "." & p_dtr_fila.Item("opcionreporte")
                    End If
                Next

                If p_str_opciones <> "" Then
                    ' Dropping the first character removes the leading pipe, so default rows (A,
                    ' x) and (B, y) give "A.x|B.y"; with no defaults the result is an empty
                    ' string.
                    Return p_str_opciones.Substring(1)
                Else
                    Return ""
                End If
            End Get
        End Property

        Public Sub New(ByVal p_obj_reporte As rep_reporte, ByVal p_obj_filtros As ArrayList)
            m_obj_repReporte = p_obj_reporte

            m_objV_filtros = p_obj_filtros

            s_excepcionFiltros()

            ' Must run in the constructor because it also fills m_dtt_indicador, which
            ' a_int_idIndicador and the indicator data sources read.
            m_enu_tipoReporte = f_enu_tipoReporte
            m_str_unidadConversion = "1"
            m_str_topIndicador = "5"
            m_str_plantillaIndicador = ""
            m_str_errorEjecucionOrigenes = ""
        End Sub

        'si el reporte es de tipo formato y si el filtro contiene 2 valores id se elimina el id refencia 
        Private Sub s_excepcionFiltros()
            ' Computed before the format check, so it runs for every report.
            Dim p_bol_eliminar As Boolean = f_bol_quitarID()
            ' Applies only to format reports with more than one filter named exactly "id"; this
            ' comparison is case-sensitive, unlike the one in a_str_nombreReporte.
            If m_obj_repReporte.a_bol_esFormato And m_objV_filtros.Cast(Of rep_campoReporte).Count(Function(c) c.a_str_campoReporte = "id") > 1 Then
                Dim p_obj_campoReporte As rep_campoReporte
                For i = 0 To m_objV_filtros.Count - 1
                    p_obj_campoReporte = m_objV_filtros(i)
                    If p_obj_campoReporte.a_str_campoReporte = "id" And p_bol_eliminar = True Then
                        ' Removes only the first id filter. Exit For is required because RemoveAt
                        ' shifts the items while the loop's upper bound stays fixed, so continuing
                        ' could index past the end.
                        m_objV_filtros.RemoveAt(i)
                        Exit For
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns False, which vetoes the removal, when any id filter is flagged as a total
        ''' parameter; returns True for an empty list.
        ''' </summary>
        Private Function f_bol_quitarID() As Boolean
            Dim p_obj_campoReporte As rep_campoReporte

            For i = 0 To m_objV_filtros.Count - 1
                p_obj_campoReporte = m_objV_filtros(i)
                If p_obj_campoReporte.a_str_campoReporte = "id" And p_obj_campoReporte.a_bol_parametroTotal = True Then
                    Return False
                End If
            Next

            Return True
        End Function

        Public Function f_dttV_dataSources() As DataTable()
            ' Uses 0 as the user id.
            Return f_dttV_dataSources(0)
        End Function

        Public Function f_dttV_dataSources(ByVal p_int_id_usuario As Integer) As DataTable()
            Dim p_arr_dtt As New ArrayList
            Dim p_dtt_fuente As DataTable = Nothing
            Dim p_str_error As String = ""
            Dim p_dtt_origenDato As DataTable
            Dim p_dtr_fila As DataRow
            Dim p_dtt_revisarOrigen As DataTable
            Dim p_dtr_filaRevision As DataRow

            ' Builds one DataTable per data origin, or the two indicator tables, in the order the
            ' template expects.
            Select Case m_enu_tipoReporte
                Case enu_tipoReporte.factor, enu_tipoReporte.tarea
                    p_dtt_origenDato = rep_origenDato.f_dttrep_origenDatos("id_reporte=" & a_int_idReporte, "", "origenDato,origenDato_codigo,duracion", m_obj_repReporte.f_str_getEid)

                    For Each p_dtr_fila In p_dtt_origenDato.Rows
                        ' p_dtt_fuente starts as Nothing and is not created here, so the next line
                        ' depends on f_str_ejecutarOrigen to supply the table through it.
                        p_str_error = rep_reporte.f_str_ejecutarOrigen(p_dtt_fuente, p_dtr_fila.Item("origendato"), m_objV_filtros, p_dtr_fila.Item("duracion"), m_obj_repReporte.f_str_getEid, p_int_id_usuario)

                        If p_str_error = "" Then
                            p_dtt_fuente.TableName = p_dtr_fila.Item("origendato")
                            p_arr_dtt.Add(p_dtt_fuente)
                        Else
                            ' Stops at the first failing origin; tables already added are still
                            ' returned.
                            m_str_errorEjecucionOrigenes &= p_str_error & " - SP: " & p_dtr_fila.Item("origendato")
                            Exit For
                        End If
                    Next
                Case enu_tipoReporte.indicador
                    ' Indicator reports get exactly two tables, "grafico" with the series and
                    ' "indicador" with the rows loaded at construction.
                    p_dtt_fuente = f_dtt_grafico(m_obj_repReporte.a_int_id, m_obj_repReporte.a_str_reporte_codigo)
                    p_dtt_fuente.TableName = "grafico"
                    p_arr_dtt.Add(p_dtt_fuente)

                    ' This is the same object as the field, so renaming it also renames
                    ' m_dtt_indicador.
                    p_dtt_fuente = m_dtt_indicador
                    p_dtt_fuente.TableName = "indicador"
                    p_arr_dtt.Add(p_dtt_fuente)
                Case Else
                    p_dtt_revisarOrigen = rep_origenDato.f_dttrep_origenDatos("id_reporte=" & a_int_idReporte, "", "origenDato,origenDato_codigo,duracion", m_obj_repReporte.f_str_getEid)

                    Dim p_int_cont As Integer = 1
                    For Each p_dtr_filaRevision In p_dtt_revisarOrigen.Rows
                        ' This branch creates a fresh table for each origin before running it.
                        p_dtt_fuente = New DataTable

                        p_str_error = rep_reporte.f_str_ejecutarOrigen(p_dtt_fuente, p_dtr_filaRevision.Item("origendato"), m_objV_filtros, p_dtr_filaRevision.Item("duracion"), m_obj_repReporte.f_str_getEid, p_int_id_usuario)

                        If p_str_error = "" Then
                            ' The raw result is reshaped by RFI; the branch chosen by
                            ' miscelanea.f_bol_esDBNULL on the code's type passes either an empty
                            ' code or the origin's code.
                            If miscelanea.f_bol_esDBNULL(p_dtr_filaRevision.Item("origenDato_codigo").GetType) Then
                                p_dtt_fuente = (New reportes.samm_logica.RFI(a_int_idReporte, p_int_id_usuario)).f_dtt_obtenerDataSource(p_dtr_filaRevision.Item("origendato"), "", p_dtt_fuente)
                            Else
                                p_dtt_fuente = (New reportes.samm_logica.RFI(a_int_idReporte, p_int_id_usuario)).f_dtt_obtenerDataSource(p_dtr_filaRevision.Item("origendato"), p_dtr_filaRevision.Item("origenDato_codigo"), p_dtt_fuente)
                            End If

                            ' The name joins a running number and the code, so the second origin
                            ' with code "X" becomes "origen2|X"; the number stays contiguous
                            ' because the loop exits on the first failure.
                            p_dtt_fuente.TableName = "origen" & p_int_cont & "|" & p_dtr_filaRevision.Item("origenDato_codigo")
                            p_arr_dtt.Add(p_dtt_fuente)
                        Else
                            m_str_errorEjecucionOrigenes &= p_str_error & " - SP: " & p_dtr_filaRevision.Item("origendato")
                            Exit For
                        End If

                        p_int_cont += 1
                    Next
            End Select

            ' Passing the element type makes ToArray return a DataTable() rather than an Object().
            Return p_arr_dtt.ToArray(GetType(DataTable))
        End Function

        Private Function f_enu_tipoReporte() As enu_tipoReporte
            ' Loads the indicator rows as a side effect that other members depend on.
            m_dtt_indicador = rep_indicador.f_dttrep_indicadores("id_reporte=" & m_obj_repReporte.a_int_id, "", _
                                                         "id,rep_reporte_reporte as titulo,descripcion,cabecera,seccion1,seccion2,seccion3,seccion4,seccion5,seccion6,seccion7,seccion8", _
                                                         m_obj_repReporte.f_str_getEid)

            ' The checks run in order: indicator rows, then a code equal to the enum name "tarea",
            ' then the format flag, and otherwise factor.
            If m_dtt_indicador.Rows.Count > 0 Then
                Return enu_tipoReporte.indicador
            End If

            If m_obj_repReporte.a_str_reporte_codigo = enu_tipoReporte.tarea.ToString Then
                Return enu_tipoReporte.tarea
            End If

            If m_obj_repReporte.a_bol_esFormato Then
                Return enu_tipoReporte.formato
            End If

            Return enu_tipoReporte.factor
        End Function

        Private Function f_dtt_grafico( _
                        ByVal p_int_idReporte As Integer, _
                        ByVal p_str_reporte As String) As DataTable
            Dim p_str_tipoGrafico As String
            Dim p_dtt_datos As DataTable
            ' The chart type is the template without its last character, so "barras1" gives
            ' "barras"; an empty template stays empty and a one-character template gives "".
            p_str_tipoGrafico = If(m_str_plantillaIndicador = "", "", m_str_plantillaIndicador.Substring(0, m_str_plantillaIndicador.Length - 1))

            ' An empty top falls back to 10 series; otherwise the stored text is converted to
            ' Integer.
            If m_str_topIndicador <> "" Then
                p_dtt_datos = reportes.samm_logica.RFI.f_dtt_establecerSeries(p_int_idReporte, m_objV_filtros, p_str_tipoGrafico, CInt(m_str_topIndicador), m_str_unidadConversion, m_obj_repReporte.f_str_getEid)
            Else
                p_dtt_datos = reportes.samm_logica.RFI.f_dtt_establecerSeries(p_int_idReporte, m_objV_filtros, p_str_tipoGrafico, 10, m_str_unidadConversion, m_obj_repReporte.f_str_getEid)
            End If

            Return p_dtt_datos
        End Function
    End Class
End Namespace
