Public Class Equipo
    ''' <summary>
    ''' The data source of the equipment-movement report: the movements of each equipo in
    ''' order, sorted by equipo and then fecha.
    ''' </summary>
    Public Shared Function f_dtt_movimientoEquipo(ByVal p_dtt As DataTable) As DataTable
        Dim p_dtv As New DataView(p_dtt)
        p_dtv.Sort = "equipo, fecha"
        Return p_dtv.ToTable
    End Function
End Class
