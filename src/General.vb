Imports NEGGeneralAdvGrid

Public Class General

    ''' <summary>
    ''' Server folder read from the UpdateFTP table by ubicacionUpdater; file names are appended to
    ''' it by plain concatenation, so the stored value must end with a path separator.
    ''' </summary>
    Dim rutaUpdater As String
    Dim ngSQL As SQL = New SQL

    ''' <summary>
    ''' Runs comprobarCarpetas first, then ubicacionUpdater, and launches the updater only when that
    ''' returns True and no start argument was given. With one argument equal to "ACTUALIZADO" in
    ''' any case, nothing happens; with one other argument an error is shown; with two or more
    ''' arguments nothing happens.
    ''' </summary>
    Public Sub actualizarSistema(ByVal pfrmLogin As Form, ByVal pCommandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String))
        Try
            ' When a debugger is attached the whole update check is skipped, so the folders and
            ' files below are neither created nor refreshed.
            If System.Diagnostics.Debugger.IsAttached Then Exit Sub 'No inicaliza actualizaciones si depuramos

            comprobarCarpetas()

            If ubicacionUpdater() Then
                'Leo argumentos de inicio
                If pCommandLineArgs.Count = 0 Then
                    ComprobarActualizacion(pfrmLogin)
                ElseIf pCommandLineArgs.Count = 1 AndAlso pCommandLineArgs.Item(0).ToUpper <> "ACTUALIZADO" Then
                    MessageBox.Show("error actualizacion", "Actualizacion", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "actualizarSistema", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the local updater copy and then closes the login form, so it must run only after
    ''' ubicacionUpdater has placed the updater in RECURSOS\TMP.
    ''' </summary>
    Private Sub ComprobarActualizacion(ByVal pfrmLogin As Form)
        Dim Actualizador As New Process
        Try
            Actualizador.StartInfo.Arguments = My.Application.Info.DirectoryPath
            Actualizador.StartInfo.FileName = My.Application.Info.DirectoryPath & "\RECURSOS\TMP\PREUpdater.exe"
            Actualizador.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            Actualizador.StartInfo.CreateNoWindow = True
            Actualizador.StartInfo.RedirectStandardInput = True
            Actualizador.StartInfo.RedirectStandardOutput = True
            Actualizador.StartInfo.RedirectStandardError = True
            Actualizador.StartInfo.UseShellExecute = False

            'lanzo actualizador
            Dim rutaLog As String = My.Application.Info.DirectoryPath & "\"
            ' Spaces become "#" so each value stays a single token in the argument string, which
            ' joins the two values with one space; for example "C:\Mi App\" is passed as
            ' "C:\Mi#App\".
            rutaLog = rutaLog.Replace(" ", "#")
            Dim AssemblyName As String = My.Application.Info.AssemblyName & ".exe"
            AssemblyName = AssemblyName.Replace(" ", "#")
            ' The updater receives the application folder and executable name. Closing the login
            ' form afterwards ends the normal startup.
            Process.Start(Actualizador.StartInfo.FileName, rutaLog & " " & AssemblyName)
            'salimos
            pfrmLogin.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "ComprobarActualizacion", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when UpdateFTP has at least one row. Any exception while copying or
    ''' reading versions is caught and shown, and the result is then False.
    ''' </summary>
    Private Function ubicacionUpdater() As Boolean
        Dim ret As Boolean = False
        Dim dt As New DataTable

        Dim bVersionCorrecta As Boolean = False

        Try
            ' Only the first column of the first row is used; any further rows are ignored.
            dt = ngSQL.EjecutarSelect(" SELECT RutaUpdaterServidor  FROM UpdateFTP", Grid.tipoAcceso.Desarrollador)
            If dt.Rows.Count > 0 Then
                rutaUpdater = dt.Rows(0).Item(0).ToString
                ret = True

                ' On the first run the three files are copied. The executable is copied without
                ' overwrite, while ruta.cfg and the zip library overwrite any existing copy.
                If Not My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\RECURSOS\TMP\PREUpdater.exe") Then
                    My.Computer.FileSystem.CopyFile(rutaUpdater & "PREUpdater.exe", My.Application.Info.DirectoryPath & "\RECURSOS\TMP\PREUpdater.exe")
                    My.Computer.FileSystem.CopyFile(rutaUpdater & "ruta.cfg", My.Application.Info.DirectoryPath & "\RECURSOS\TMP\ruta.cfg", True)
                    My.Computer.FileSystem.CopyFile(rutaUpdater & "ICSharpCode.SharpZipLib.dll", My.Application.Info.DirectoryPath & "\RECURSOS\TMP\ICSharpCode.SharpZipLib.dll", True)
                Else
                    Dim FInfoNuevoUpdater As FileVersionInfo = FileVersionInfo.GetVersionInfo(rutaUpdater & "PREUpdater.exe")
                    Dim FinfoUpdaterActual As FileVersionInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\RECURSOS\TMP\PREUpdater.exe")
                    If New Version(FInfoNuevoUpdater.ProductMajorPart, FInfoNuevoUpdater.ProductMinorPart, FInfoNuevoUpdater.ProductBuildPart, FInfoNuevoUpdater.ProductPrivatePart) >
                       New Version(FinfoUpdaterActual.ProductMajorPart, FinfoUpdaterActual.ProductMinorPart, FinfoUpdaterActual.ProductBuildPart, FinfoUpdaterActual.ProductPrivatePart) Then
                        bVersionCorrecta = True
                    End If

                    ' Each file is deleted before copying because these CopyFile calls do not
                    ' overwrite and would throw if the target existed.
                    If bVersionCorrecta Then
                        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\RECURSOS\TMP\PREUpdater.exe") Then
                            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\RECURSOS\TMP\PREUpdater.exe")
                        End If
                        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\RECURSOS\TMP\ruta.cfg") Then
                            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\RECURSOS\TMP\ruta.cfg")
                        End If
                        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\RECURSOS\TMP\ICSharpCode.SharpZipLib.dll") Then
                            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\RECURSOS\TMP\ICSharpCode.SharpZipLib.dll")
                        End If
                        My.Computer.FileSystem.CopyFile(rutaUpdater & "PREUpdater.exe", My.Application.Info.DirectoryPath & "\RECURSOS\TMP\PREUpdater.exe")
                        My.Computer.FileSystem.CopyFile(rutaUpdater & "ruta.cfg", My.Application.Info.DirectoryPath & "\RECURSOS\TMP\ruta.cfg")
                        My.Computer.FileSystem.CopyFile(rutaUpdater & "ICSharpCode.SharpZipLib.dll", My.Application.Info.DirectoryPath & "\RECURSOS\TMP\ICSharpCode.SharpZipLib.dll")
                    End If
                End If
            Else
                MessageBox.Show("No esta definida la configuración para las actualizaciones automáticas, en la tabla de sistema UpdateFTP", "Actualizaciones automáticas", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            ' ret is True here even when no copy was needed, because only the presence of the
            ' configuration row decides it.
            Return ret
        Catch ex As Exception
            MessageBox.Show(ex.Message, "ubicacionUpdater", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the Updates folder and its log exist. Existing ones are left as they are.
    ''' </summary>
    Private Sub comprobarCarpetas()
        Try
            If Not My.Computer.FileSystem.DirectoryExists(My.Application.Info.DirectoryPath & "\Updates") Then
                My.Computer.FileSystem.CreateDirectory(My.Application.Info.DirectoryPath & "\Updates")
            End If

            If Not My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\Updates\lastupd.log") Then
                ' The log is seeded with "LASTUPD=[0]" only when it is missing, so a log that
                ' already exists keeps its content.
                My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\Updates\lastupd.log", "LASTUPD=[0]", False)
            End If


        Catch ex As Exception
            MessageBox.Show(ex.Message, "comprobarCarpetas", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End Try
    End Sub

End Class
