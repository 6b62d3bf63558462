Namespace samm_datos
    ''' <summary>
    ''' The catalogue types, with the values stored in id_tipoCatalogo.
    ''' </summary>
    Public Enum enu_tipoCatalogo
        itemDocumento = 1
        kitActividades = 2
        tempario = 3
    End Enum
End Namespace
