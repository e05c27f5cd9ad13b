' Stand-in for Microsoft.VisualBasic.FileSystem.CurDir(Drive), compiled in only where the build is not
' for Windows (stubs/stubs.targets). Mono's Visual Basic run-time throws ArgumentException for a drive
' that is not a letter; here there are no drives, so the current directory is the answer.
Module FileSystemStandIn
    Public Function CurDir(ByVal Drive As Char) As String
        Return IO.Directory.GetCurrentDirectory()
    End Function
End Module
