' Example host program: does the host's part at login and no more.
Module Ejemplo

    Sub Main(ByVal args As String())
        Dim frmLogin As New Form With {.Text = "Login"}
        Dim general As New NEGUpdater.General
        general.actualizarSistema(frmLogin, New ObjectModel.ReadOnlyCollection(Of String)(args))
        If Not frmLogin.IsDisposed Then Application.Run(frmLogin)
    End Sub

End Module
