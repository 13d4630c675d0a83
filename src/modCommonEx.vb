Imports System.IO
Public Module modCommonEx
    Public Function GetBjacTempPathEx() As String
        Return GetBjacTempPath()
    End Function

    ''' <summary>
    ''' Get directory size in bytes.
    ''' </summary>
    ''' <returns>Directory size.</returns>
    Public Function DirectorySize(ByVal dInfo As DirectoryInfo, ByVal includeSubDir As Boolean) As Long
        ' Enumerate all the files
        Dim totalSize As Long = dInfo.EnumerateFiles().Sum(Function(ByVal [file] As FileInfo) [file].Length)

        ' If Using Recursive Size Calc.
        If includeSubDir Then
            ' Recurses with includeSubDir True, so every level below is counted. Enumeration
            ' errors such as access denial propagate to the caller.
            totalSize += dInfo.EnumerateDirectories().Sum(Function(ByVal dir As DirectoryInfo) DirectorySize(dir, True))
        End If
        Return totalSize
    End Function
End Module
