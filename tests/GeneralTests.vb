' One test a job of ../shared/JOBS.md, each through General.actualizarSistema as the host calls it,
' against MariaDB (NEG_CONEXION) and the PREUpdater stand-in copied into a server folder.
Public Class GeneralTests

    ''' <summary>
    ''' Runs General.actualizarSistema as the host does, against an UpdateFTP row and a temporary
    ''' server folder holding copies of the three files named here. The constructor wipes Updates
    ''' and RECURSOS beside the test binaries, fills the server folder and leaves the table with one
    ''' row pointing at it, so each test starts from that state. Each test then checks files under
    ''' RECURSOS/TMP, lastupd.log, the log of the launched PREUpdater, the box captions collected in
    ''' cajas and whether the login form was disposed.
    ''' </summary>
    Private Shared ReadOnly Archivos As String() = {"PREUpdater.exe", "ruta.cfg", "ICSharpCode.SharpZipLib.dll"}
    Private ReadOnly dir As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly tmp As String = IO.Path.Combine(dir, "RECURSOS", "TMP")
    Private ReadOnly logUpdater As String = IO.Path.Combine(tmp, "PREUpdater.log")
    ''' <summary>
    ''' The trailing "/" is needed because server paths are built by plain concatenation, as in
    ''' servidor &amp; f, and the table row stores this same string.
    ''' </summary>
    Private ReadOnly servidor As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & "/"
    Private ReadOnly cajas As New List(Of String)
    Private ReadOnly login As New Form

    Public Sub New()
        For Each d In {"Updates", "RECURSOS"}
            ' Recursive deletion clears what an earlier test left, since these folders sit beside
            ' the shared binaries while xUnit builds a fresh instance per test.
            If IO.Directory.Exists(IO.Path.Combine(dir, d)) Then IO.Directory.Delete(IO.Path.Combine(dir, d), True)
        Next
        IO.Directory.CreateDirectory(servidor)
        For Each f In Archivos
            IO.File.Copy(IO.Path.Combine(dir, f), servidor & f)
        Next
        Fila(servidor)
    End Sub

    ''' <summary>
    ''' The DELETE runs first, so the table ends with at most one row; Nothing leaves it empty,
    ''' which SinConfiguracion_AvisaYNoCopiaNada relies on.
    ''' </summary>
    Private Shared Sub Fila(ByVal ruta As String)
        Using con As New MySqlConnection(Environment.GetEnvironmentVariable("NEG_CONEXION"))
            con.Open()
            Using cmd As New MySqlCommand("DELETE FROM UpdateFTP", con)
                cmd.ExecuteNonQuery()
                If ruta IsNot Nothing Then
                    cmd.CommandText = "INSERT INTO UpdateFTP (RutaUpdaterServidor) VALUES (@ruta)"
                    cmd.Parameters.AddWithValue("@ruta", ruta)
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using
    End Sub

    ' Calls the library as the host does; a timer notes the caption of each box that opens, and closes it.
    Private Sub Actualizar(ByVal ParamArray args As String())
        ' A modal box blocks the call, but its message loop still raises this Windows Forms
        ' timer's Tick on the same thread. OpenForms is copied to a list first because closing a
        ' form changes that collection mid-loop.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f.Modal Then cajas.Add(f.Text) : f.Close()
                               Next
                           End Sub
        t.Start()
        Call New General().actualizarSistema(login, New ObjectModel.ReadOnlyCollection(Of String)(args))
        t.Stop()
    End Sub

    <Fact>
    Public Sub SinArgumentos_InstalaYLanzaElUpdaterYCierraElLogin()
        Actualizar()
        Assert.Equal("LASTUPD=[0]", IO.File.ReadAllText(IO.Path.Combine(dir, "Updates", "lastupd.log")))
        For Each f In Archivos
            Assert.True(IO.File.Exists(IO.Path.Combine(tmp, f)), f)
        Next
        ' The updater runs as its own process, so this polls up to 100 times at 100 ms, about ten
        ' seconds, for its log.
        For i = 1 To 100
            If IO.File.Exists(logUpdater) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Dim linea = IO.File.ReadAllText(logUpdater).Trim()
        ' BaseDirectory ends with a separator; trimming it lets dir match the start of the logged
        ' line.
        Assert.StartsWith(dir.TrimEnd("/"c), linea)
        Assert.EndsWith("NEGUpdater.exe", linea) ' no entry assembly under the runner: My.Application.Info names the library
        Assert.True(login.IsDisposed)
        Assert.Empty(cajas)
    End Sub

    <Fact>
    Public Sub UpdaterInstalado_SeRenuevaSoloSiElDelServidorEsMasNuevo()
        ' Text files without version data count as older, so the first call is expected to replace
        ' all three with the server copies.
        IO.Directory.CreateDirectory(tmp)
        For Each f In Archivos
            IO.File.WriteAllText(IO.Path.Combine(tmp, f), "version 0")
        Next
        Actualizar("ACTUALIZADO")
        For Each f In Archivos
            Assert.Equal(IO.File.ReadAllBytes(servidor & f), IO.File.ReadAllBytes(IO.Path.Combine(tmp, f)))
        Next
        ' A local edit must survive while the server's ruta.cfg is no newer.
        IO.File.WriteAllText(IO.Path.Combine(tmp, "ruta.cfg"), "propio")
        Actualizar("ACTUALIZADO")
        Assert.Equal("propio", IO.File.ReadAllText(IO.Path.Combine(tmp, "ruta.cfg")))
        IO.File.Copy(IO.Path.Combine(dir, "MySqlConnector.dll"), servidor & "PREUpdater.exe", True) ' 2.4.0: newer than 2.0.0 in the minor part only
        Actualizar("ACTUALIZADO")
        Assert.Equal(IO.File.ReadAllBytes(servidor & "PREUpdater.exe"), IO.File.ReadAllBytes(IO.Path.Combine(tmp, "PREUpdater.exe")))
        Assert.Empty(cajas)
    End Sub

    <Fact>
    Public Sub UnArgumento_ActualizadoSigueYOtroSeReporta()
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "Updates"))
        IO.File.WriteAllText(IO.Path.Combine(dir, "Updates", "lastupd.log"), "LASTUPD=[7]")
        ' Lowercase "actualizado" still shows no box, so the argument match ignores case; "otro"
        ' shows one box and touches nothing else.
        Actualizar("actualizado")
        Assert.Empty(cajas)
        Actualizar("otro")
        Assert.Equal({"Actualizacion"}, cajas)
        Assert.Equal("LASTUPD=[7]", IO.File.ReadAllText(IO.Path.Combine(dir, "Updates", "lastupd.log")))
        Assert.False(IO.File.Exists(logUpdater))
        Assert.False(login.IsDisposed)
    End Sub

    <Fact>
    Public Sub SinConfiguracion_AvisaYNoCopiaNada()
        Fila(Nothing)
        Actualizar()
        Assert.Equal({"Actualizaciones automáticas"}, cajas)
        Assert.False(IO.Directory.Exists(tmp))
        Assert.False(login.IsDisposed)
    End Sub

    <Fact>
    Public Sub ArchivoQueFaltaEnElServidor_SeReportaConElNombreDelPaso()
        ' With ruta.cfg gone from the server, the reported box is captioned with the step's name.
        IO.File.Delete(servidor & "ruta.cfg")
        Actualizar()
        Assert.Equal({"ubicacionUpdater"}, cajas)
        Assert.False(IO.File.Exists(logUpdater))
        Assert.False(login.IsDisposed)
    End Sub

End Class
