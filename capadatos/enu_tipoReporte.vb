Namespace samm_datos
    ''' <summary>
    ''' Report kinds, implicitly numbered 0 to 3 in declaration order.
    ''' </summary>
    Public Enum enu_tipoReporte
        factor
        tarea
        indicador
        formato
    End Enum
End Namespace
