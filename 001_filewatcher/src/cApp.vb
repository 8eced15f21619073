Imports System.Reflection

Public Class cApp
    ''' <summary>
    ''' Cuts the assembly's path after its last separator, keeping the separator: "\Program
    ''' Files\fw\fw.exe" gives "\Program Files\fw\". A "file:" CodeBase, as on Mono, is made a path first.
    ''' </summary>
    Public Shared Function GetAppPath() As String
        Dim sPath As String = Assembly.GetExecutingAssembly().GetName().CodeBase
        If sPath.StartsWith("file:") Then sPath = New Uri(sPath).LocalPath
        sPath = sPath.Substring(0, sPath.LastIndexOf(System.IO.Path.DirectorySeparatorChar) + 1)
        Return sPath
    End Function
End Class
