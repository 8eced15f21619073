''' <summary>
''' Appends one line per file system event to the log at _sPath, skipping paths that match an entry
''' in exclusion.txt beside the executable.
''' </summary>
Public Class Logger

Dim _sPath As String

Dim _sw As System.IO.StreamWriter

''' <summary>
''' Exclusion list, loaded in the constructor and searched by every vLog method on each event.
''' </summary>
Dim exDoc As New System.Xml.XmlDocument

''' <summary>
''' Creates an empty log if none exists, and on first run writes exclusion.txt with an appSettings
''' root holding two Ex entries.
''' </summary>
Public Sub New(ByVal sPath As String)
    _sPath = sPath
    If Not System.IO.File.Exists(sPath) Then
        Dim fs As New System.IO.FileStream(_sPath, System.IO.FileMode.OpenOrCreate)
        Dim sw As New System.IO.StreamWriter(fs)
        sw.Write("")
        sw.Close()
    End If

    If Not System.IO.File.Exists(cApp.GetAppPath & "\exclusion.txt") Then
        Dim fs As New System.IO.FileStream(cApp.GetAppPath & "\exclusion.txt", System.IO.FileMode.OpenOrCreate)
        Dim sw As New System.IO.StreamWriter(fs)
        sw.Write("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<appSettings>" & vbCrLf & "</appSettings>")
        sw.Close()

        ' Loads the skeleton just written so that new elements belong to this document and can be
        ' appended under its root.
        exDoc.Load(cApp.GetAppPath & "\exclusion.txt")

        Dim Ex1 As System.Xml.XmlNode = exDoc.CreateElement("Ex")
        Ex1.Attributes.Append(exDoc.CreateAttribute("Path"))
        Ex1.Attributes.GetNamedItem("Path").InnerText = "Program Files\Spb Insight"
        exDoc.DocumentElement.AppendChild(Ex1)

        Dim Ex2 As System.Xml.XmlNode = exDoc.CreateElement("Ex")
        Ex2.Attributes.Append(exDoc.CreateAttribute("Path"))
        Ex2.Attributes.GetNamedItem("Path").InnerText = "WMDRM"


        ' Appending a node that is already in the tree moves it, so the saved file holds Ex1 once,
        ' followed by Ex2.
        exDoc.DocumentElement.AppendChild(Ex1)
        exDoc.DocumentElement.AppendChild(Ex2)
        exDoc.Save(cApp.GetAppPath & "\exclusion.txt")
    End If

    ' A load failure is ignored. exDoc then has no root element, and each vLog method throws when
    ' it reads DocumentElement.
    Try
        exDoc.Load(cApp.GetAppPath & "\exclusion.txt")
    Catch ex As Exception

    End Try
End Sub

''' <summary>
''' Writes to the log path the same empty XML skeleton used for exclusion.txt.
''' </summary>
Private Sub vCreateLog(ByVal sName As String)
    Dim fs As New System.IO.FileStream(_sPath, System.IO.FileMode.OpenOrCreate)
    Dim sw As New System.IO.StreamWriter(fs)
    sw.Write("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<appSettings>" & vbCrLf & "</appSettings>")
    sw.Close()
End Sub


''' <summary>
''' Parses the whole log as XML, adds one Upd element and rewrites the file. This needs the log to
''' be a well-formed document with a root element.
''' </summary>
Private Sub vAppendEntry(ByVal sModifiedFilePath As String, ByVal sModifyKind As String)
    Dim xml As New System.Xml.XmlDocument
    xml.Load(_sPath)
    Dim LogNode As System.Xml.XmlNode = xml.CreateElement("Upd")
    LogNode.Attributes.Append(xml.CreateAttribute("Kind"))
    LogNode.Attributes.GetNamedItem("Kind").InnerText = sModifyKind
    LogNode.Attributes.Append(xml.CreateAttribute("Path"))
    LogNode.Attributes.GetNamedItem("Path").InnerText = sModifiedFilePath
    xml.DocumentElement.AppendChild(LogNode)
    xml.Save(_sPath)
End Sub


''' <summary>
''' Each vLog method checks its path against the list before appending one line, with its own Kind
''' value.
''' </summary>
Public Sub vLogDirDelete(ByVal sModifiedFilePath As String)
    Dim sWork As String = LCase(sModifiedFilePath)
    Dim bFlag As Boolean = False
    Dim xe As System.Xml.XmlNodeList = exDoc.DocumentElement.GetElementsByTagName("Ex")
    For Each e As System.Xml.XmlNode In xe
        ' The match is a case-insensitive substring search. Only a hit at index 1 or later
        ' excludes the path: "windows\wmdrm\a" gives 8 and is skipped, while "wmdrm\a" gives 0 and
        ' is logged.
        Dim i As Integer = sWork.IndexOf(LCase(e.Attributes("Path").Value))
        If i > 0 Then
            bFlag = True
            Exit For
        End If
    Next
    If Not bFlag Then

        ' The log is opened in append mode and closed for every entry, so no handle stays open
        ' between events.
        Dim writer As New System.IO.StreamWriter(_sPath, True)
        writer.WriteLine("<Upd Kind=""DelDir"" Path=""" & sEscape(sModifiedFilePath) & """ />")
        writer.Close()
    End If
End Sub

Public Sub vLogDirCreate(ByVal sModifiedFilePath As String)
    Dim sWork As String = LCase(sModifiedFilePath)
    Dim bFlag As Boolean = False
    Dim xe As System.Xml.XmlNodeList = exDoc.DocumentElement.GetElementsByTagName("Ex")
    For Each e As System.Xml.XmlNode In xe
        Dim i As Integer = sWork.IndexOf(LCase(e.Attributes("Path").Value))
        If i > 0 Then
            bFlag = True
            Exit For
        End If
    Next
    If Not bFlag Then

        Dim writer As New System.IO.StreamWriter(_sPath, True)
        writer.WriteLine("<Upd Kind=""NewDir"" Path=""" & sEscape(sModifiedFilePath) & """ />")
        writer.Close()
    End If
End Sub

Public Sub vLogFileDelete(ByVal sModifiedFilePath As String)
    Dim sWork As String = LCase(sModifiedFilePath)
    Dim bFlag As Boolean = False
    Dim xe As System.Xml.XmlNodeList = exDoc.DocumentElement.GetElementsByTagName("Ex")
    For Each e As System.Xml.XmlNode In xe
        Dim i As Integer = sWork.IndexOf(LCase(e.Attributes("Path").Value))
        If i > 0 Then
            bFlag = True
            Exit For
        End If
    Next

    If Not bFlag Then

        Dim writer As New System.IO.StreamWriter(_sPath, True)
        writer.WriteLine("<Upd Kind=""DelFile"" Path=""" & sEscape(sModifiedFilePath) & """ />")
        writer.Close()
    End If
End Sub

Public Sub vLogFileEdit(ByVal sModifiedFilePath As String)
    Dim sWork As String = LCase(sModifiedFilePath)
    Dim bFlag As Boolean = False
    Dim xe As System.Xml.XmlNodeList = exDoc.DocumentElement.GetElementsByTagName("Ex")
    For Each e As System.Xml.XmlNode In xe
        Dim i As Integer = sWork.IndexOf(LCase(e.Attributes("Path").Value))
        If i > 0 Then
            bFlag = True
            Exit For
        End If
    Next
    If Not bFlag Then

        Dim writer As New System.IO.StreamWriter(_sPath, True)
        writer.WriteLine("<Upd Kind=""EditFile"" Path=""" & sEscape(sModifiedFilePath) & """ />")
        writer.Close()
    End If
End Sub

Public Sub vLogFileCreate(ByVal sModifiedFilePath As String)
    Dim sWork As String = LCase(sModifiedFilePath)
    Dim bFlag As Boolean = False
    Dim xe As System.Xml.XmlNodeList = exDoc.DocumentElement.GetElementsByTagName("Ex")
    For Each e As System.Xml.XmlNode In xe
        Dim i As Integer = sWork.IndexOf(LCase(e.Attributes("Path").Value))
        If i > 0 Then
            bFlag = True
            Exit For
        End If
    Next

    If Not bFlag Then

        Dim writer As New System.IO.StreamWriter(_sPath, True)
        writer.WriteLine("<Upd Kind=""NewFile"" Path=""" & sEscape(sModifiedFilePath) & """ />")
        writer.Close()
    End If
End Sub

''' <summary>
''' Only the old name is checked against the exclusion list. The new path is logged whatever it
''' contains.
''' </summary>
Public Sub vLogFileRename(ByVal sOld As String, ByVal sNew As String)
    Dim sWork As String = LCase(sOld)
    Dim bFlag As Boolean = False
    Dim xe As System.Xml.XmlNodeList = exDoc.DocumentElement.GetElementsByTagName("Ex")
    For Each e As System.Xml.XmlNode In xe
        Dim i As Integer = sWork.IndexOf(LCase(e.Attributes("Path").Value))
        If i > 0 Then
            bFlag = True
            Exit For
        End If
    Next

    If Not bFlag Then

        Dim writer As New System.IO.StreamWriter(_sPath, True)
        writer.WriteLine("<Upd Kind=""RenFile"" Path=""" & sEscape(sOld) & """ newPath=""" & sEscape(sNew) & """ />")
        writer.Close()
    End If
End Sub

Public Sub vLogDirRename(ByVal sOld As String, ByVal sNew As String)
    Dim sWork As String = LCase(sOld)
    Dim bFlag As Boolean = False
    Dim xe As System.Xml.XmlNodeList = exDoc.DocumentElement.GetElementsByTagName("Ex")
    For Each e As System.Xml.XmlNode In xe
        Dim i As Integer = sWork.IndexOf(LCase(e.Attributes("Path").Value))
        If i > 0 Then
            bFlag = True
            Exit For
        End If
    Next

    If Not bFlag Then

        Dim writer As New System.IO.StreamWriter(_sPath, True)
        writer.WriteLine("<Upd Kind=""RenDir"" Path=""" & sEscape(sOld) & """ newPath=""" & sEscape(sNew) & """ />")
        writer.Close()
    End If
End Sub

''' <summary>
''' Replaces the characters that would end or break a quoted XML attribute with entities.
''' </summary>
Private Shared Function sEscape(ByVal s As String) As String
    Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace("""", "&quot;")
End Function

Public Sub vLogException(ByVal exc As Exception)
    Dim writer As New System.IO.StreamWriter(_sPath, True)
    writer.WriteLine("<Exc Message=""" & sEscape(exc.Message) & """ />")
    writer.Close()
End Sub

End Class
