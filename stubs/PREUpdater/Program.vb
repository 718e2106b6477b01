' Stand-in for the maker's updater program PREUpdater, which can't be had here: it appends the
' arguments it was started with, as one line, to PREUpdater.log beside itself, and exits.
Module Program

    Sub Main(ByVal args As String())
        IO.File.AppendAllText(IO.Path.Combine(My.Application.Info.DirectoryPath, "PREUpdater.log"), String.Join(" ", args) & vbNewLine)
    End Sub

End Module
