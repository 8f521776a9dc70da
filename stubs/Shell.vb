' Stand-in for Visual Basic's Shell off Windows: Mono hands the path's backslashes to the new
' process as they are, so they are turned into this machine's separator before the real Shell runs.
Module MonoShell
    Function Shell(PathName As String, Style As AppWinStyle) As Integer
        Return Interaction.Shell(PathName.Replace("\"c, IO.Path.DirectorySeparatorChar), Style)
    End Function
End Module
