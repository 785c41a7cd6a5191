' Stand-in for one member of Visual Basic's run-time library, Microsoft.VisualBasic.FileSystem.ChDrive,
' which Mono's run-time library rejects for a path with no drive letter. It is compiled into the
' engine (root namespace ZenviDex), so the engine's own ChDrive calls reach it first.
Module FileSystem

    ''' <summary>
    ''' Makes the drive named by the first letter of Drive the current drive. Where paths have no
    ''' drive letters there is one root and so nothing to change; a drive letter is handed on to
    ''' the run-time library.
    ''' </summary>
    Public Sub ChDrive(ByVal Drive As String)
        If Drive = "" OrElse Drive.StartsWith(IO.Path.DirectorySeparatorChar) Then Exit Sub
        Microsoft.VisualBasic.FileSystem.ChDrive(Drive)
    End Sub

End Module
