''' <summary>
''' Caches one profile's table and action permissions and answers checks from that cache.
''' s_setPermisos must run first, because before that the cache is empty and every check returns
''' False.
''' </summary>
Public Class Seguridad
    Private m_dtt_permisos As New DataTable

    ''' <summary>
    ''' Loads the actions that the profile holds on each table.
    ''' </summary>
    Public Sub s_setPermisos(ByVal p_int_perfil As Integer)
        m_dtt_permisos = tablas.f_dtt_consultar("SELECT tabla, accion FROM seg_permiso WHERE id_perfil=@p0", p_int_perfil)
    End Sub

    Public Function f_bln_tienePermiso(ByVal p_str_tabla As String, ByVal p_str_accion As String) As Boolean
        For Each p_dtr As DataRow In m_dtt_permisos.Rows
            ' Both the table and the action match case-insensitively.
            If String.Compare(p_dtr("tabla"), p_str_tabla, True) = 0 AndAlso String.Compare(p_dtr("accion"), p_str_accion, True) = 0 Then Return True
        Next
        Return False
    End Function
End Class
