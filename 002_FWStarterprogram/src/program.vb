' Starts SD Sync.exe once for each Computer element in sdsync.dat whose SDID attribute matches the
' identity stored on the card. The module fields are filled in order: special sets PrgFldr, then
' main reads SDName and SDID before scanning the XML.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Security.Permissions
Module program
    <DllImport("coredll")> Private Function GetCapture() As IntPtr
    End Function
    <DllImport("coredll")> Private Function SHGetSpecialFolderPath(ByVal hwnd As IntPtr, _
    ByVal strPath As StringBuilder, ByVal ind As Integer, _
    ByVal crt As Integer) As Boolean
    End Function

    Const CSIDL_PROGRAMS = 2

    Private PrgFldr As String
    Private SDName As String
    Private SDID As String
    Public Sub special()
        Dim sb As StringBuilder = New StringBuilder(255)
        ' The folder comes from the numeric id passed here.
        SHGetSpecialFolderPath(GetCapture(), sb, &H26, 0)
        PrgFldr = sb.ToString
    End Sub

    Public Sub main()
        special()
        ' This read sits outside the Try, so a missing file is not reported by the message box.
        Dim SDNameSR As New StreamReader(PrgFldr & "\SD Sync\SD Path.txt")
        ' Trailing CR and LF are trimmed, so "path\r\n" becomes "path".
        SDName = SDNameSR.ReadToEnd.TrimEnd(ControlChars.Cr, ControlChars.Lf)
        SDNameSR.Close()
        Try
            ' The card path is prepended to the full program-folder path. If the file is absent,
            ' SDID stays Nothing, which VB compares as empty.
            If File.Exists(SDName & PrgFldr & "\SD Sync\Identity.txt") Then
                Dim SDIDSR As New StreamReader(SDName & PrgFldr & "\SD Sync\Identity.txt")
                SDID = SDIDSR.ReadToEnd.TrimEnd(ControlChars.Cr, ControlChars.Lf)
                SDIDSR.Close()
            End If
            Dim xDoc As New Xml.XmlDocument
            xDoc.Load(PrgFldr & "\SD Sync\sdsync.dat")
            Dim xNodeList As Xml.XmlNodeList
            xNodeList = xDoc.DocumentElement.GetElementsByTagName("Computer")
            Dim xNode As Xml.XmlNode
            For Each xNode In xNodeList
                If xNode.Attributes("SDID").Value = SDID Then
                    ' Each argument is quoted so paths containing spaces stay whole.
                    Process.Start(PrgFldr & "\SD Sync\SD Sync.exe", """" & SDName & """ """ & PrgFldr & "\SD Sync\" & xNode.Attributes("LogFileName").Value & """")
                End If
            Next
            Application.Exit()
        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub

End Module
