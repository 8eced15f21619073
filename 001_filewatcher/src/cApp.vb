Imports System.Reflection

Public Class cApp
    ''' <summary>
    ''' Cuts the assembly's CodeBase after its last backslash, keeping the separator: "\Program
    ''' Files\fw\fw.exe" gives "\Program Files\fw\".
    ''' </summary>
    Public Shared Function GetAppPath() As String
        Dim sPath As String = Assembly.GetExecutingAssembly().GetName().CodeBase
        sPath = sPath.Substring(0, sPath.LastIndexOf("\") + 1)
        Return sPath
    End Function
End Class
