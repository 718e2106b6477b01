' Stand-in for the maker's library NEGGeneralAdvGrid, which can't be had here: only the members
' NEGUpdater calls. EjecutarSelect runs the SELECT on MariaDB; the connection string is NEG_CONEXION.
Public Class SQL

    Public Function EjecutarSelect(ByVal pSQL As String, ByVal pAcceso As Grid.tipoAcceso) As DataTable
        Dim dt As New DataTable
        Using con As New MySqlConnection(Environment.GetEnvironmentVariable("NEG_CONEXION"))
            Using da As New MySqlDataAdapter(pSQL, con)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Class

Public Class Grid

    Public Enum tipoAcceso
        Desarrollador
    End Enum

End Class
