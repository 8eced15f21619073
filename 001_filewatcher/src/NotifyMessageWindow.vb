' Turns shell file-change notifications, delivered as window messages, into events on the owning
' Watcher. WndProc reads the FILECHANGENOTIFY that LParam points to. It skips a notification that
' repeats the last forwarded one. Otherwise it maps the event id to one Watcher On... method,
' passing FileSystemEventArgs or RenamedEventArgs, and records the notification. Every non-null
' notification block is then released through Watcher.SHChangeNotifyFree. Watcher registers this
' window's Hwnd, so the window is created in Watcher's constructor, before AddNotification.
Imports System
Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.InteropServices

Public Class NotifyMessageWindow
    Inherits MessageWindow

    ''' <summary>
    ''' Only messages with this id are decoded; every other message goes straight to the base
    ''' handler.
    ''' </summary>
    Private Const WM_FILECHANGEINFO As Int32 = 33025

    ''' <summary>
    ''' Path and timestamp of the last forwarded notification; bDifferentNotif reads it and
    ''' vSetLastNotifTime overwrites it.
    ''' </summary>
    Private _lastModif As Modification
    Private _watcher As Watcher

    Private Structure Modification
        Dim sFile As String
        Dim dwLowDateTime As Int32
        Dim dwHighDateTime As Int32
    End Structure

    Public Sub New(ByVal w As Watcher)
        _watcher = w
    End Sub

    'Filter multiple events
    Private Function bDifferentNotif(ByVal fchnot As FILECHANGENOTIFY)
        ' Returns False only when the path at dwItem1 and both timestamp halves all equal the
        ' stored values. For example, two update messages for the same file carrying the same time
        ' collapse into one event.
        Dim pFile As IntPtr, strFile As String
        pFile = New IntPtr(fchnot.dwItem1)
        strFile = Marshal.PtrToStringUni(pFile)
        If _lastModif.sFile = strFile And _
        fchnot.dwLowDateTime = _lastModif.dwLowDateTime And _
        fchnot.dwHighDateTime = _lastModif.dwHighDateTime Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Called only from a matched Select case, so notifications with unhandled event ids never
    ''' change the duplicate filter.
    ''' </summary>
    Private Sub vSetLastNotifTime(ByVal fchnot As FILECHANGENOTIFY)
        _lastModif.sFile = Marshal.PtrToStringUni(New IntPtr(fchnot.dwItem1))
        _lastModif.dwLowDateTime = fchnot.dwLowDateTime
        _lastModif.dwHighDateTime = fchnot.dwHighDateTime
    End Sub

    Protected Overloads Overrides Sub WndProc(ByRef msg As Message)
        Dim fchnot As FILECHANGENOTIFY, e As FileSystemEventArgs
        Dim pRen As IntPtr, ren As RenamedEventArgs, strDir As String
        Dim str As String, strNewName As String, strOldName As String

        If msg.Msg = WM_FILECHANGEINFO Then
            ' A zero LParam has no structure to read or free; returning here also skips setting
            ' Result and calling the base handler.
            If msg.LParam = Nothing Then Return

            pRen = msg.LParam
            If pRen.ToInt32() = 0 Then
                Return
            End If
            ' Copies the notification out of unmanaged memory; dwItem1 and dwItem2 are read as
            ' addresses of Unicode path strings.
            fchnot = CType(Marshal.PtrToStructure(msg.LParam, GetType(FILECHANGENOTIFY)), FILECHANGENOTIFY)

            If bDifferentNotif(fchnot) Then
                ' wEventId is matched by exact value. SHCNE_RENAME and SHCNE_RENAMEITEM share the
                ' value 1, so a rename arrives at the RENAMEITEM case, and a combined flag value
                ' matches no case.
                Select Case fchnot.wEventId
                    'add a file or subdirectory item
                    Case SHCNE.SHCNE_CREATE
                        pRen = New IntPtr(fchnot.dwItem1)
                        strDir = Marshal.PtrToStringUni(pRen)
                        e = New FileSystemEventArgs(_watcher.Path, strDir)
                        _watcher.OnFileCreated(e)
                        vSetLastNotifTime(fchnot)

                        'added a new subdirectory
                    Case SHCNE.SHCNE_MKDIR 'also when moving a file into directory
                        pRen = New IntPtr(fchnot.dwItem1)
                        strDir = Marshal.PtrToStringUni(pRen)
                        e = New FileSystemEventArgs(_watcher.Path, strDir)
                        _watcher.OnDirCreated(e)
                        vSetLastNotifTime(fchnot)

                        'deleted a subdirectory
                    Case SHCNE.SHCNE_RMDIR
                        pRen = New IntPtr(fchnot.dwItem1)
                        strDir = Marshal.PtrToStringUni(pRen)
                        e = New FileSystemEventArgs(_watcher.Path, strDir)
                        _watcher.OnDirDeleted(e)
                        vSetLastNotifTime(fchnot)

                        'deleted a file or subdirectory item
                    Case SHCNE.SHCNE_DELETE
                        pRen = New IntPtr(fchnot.dwItem1)
                        strDir = Marshal.PtrToStringUni(pRen)
                        e = New FileSystemEventArgs(_watcher.Path, strDir)
                        _watcher.OnFileDeleted(e)
                        vSetLastNotifTime(fchnot)

                        'item attributes have changed
                    Case SHCNE.SHCNE_UPDATEITEM
                        pRen = New IntPtr(fchnot.dwItem1)
                        str = Marshal.PtrToStringUni(pRen)
                        e = New FileSystemEventArgs(_watcher.Path, str)
                        _watcher.OnFileChanged(e)
                        vSetLastNotifTime(fchnot)

                    Case SHCNE.SHCNE_RENAMEFOLDER
                        pRen = New IntPtr(fchnot.dwItem1)
                        strOldName = Marshal.PtrToStringUni(pRen)
                        pRen = New IntPtr(fchnot.dwItem2)
                        strNewName = Marshal.PtrToStringUni(pRen)

                        ' RenamedEventArgs takes the new name before the old one, hence the
                        ' argument order here.
                        ren = New RenamedEventArgs(_watcher.Path, strNewName, strOldName)
                        _watcher.OnDirRenamed(ren)
                        vSetLastNotifTime(fchnot)

                        'Renamed a file or subdirectory item
                    Case SHCNE.SHCNE_RENAMEITEM
                        pRen = New IntPtr(fchnot.dwItem1)
                        strOldName = Marshal.PtrToStringUni(pRen)
                        pRen = New IntPtr(fchnot.dwItem2)
                        strNewName = Marshal.PtrToStringUni(pRen)

                        ren = New RenamedEventArgs(_watcher.Path, strNewName, strOldName)
                        _watcher.OnFileRenamed(ren)
                        vSetLastNotifTime(fchnot)

                End Select
            End If

            ' Runs for both duplicate and forwarded notifications. Every path was already copied
            ' into a managed string by PtrToStringUni, so the event arguments do not depend on
            ' this memory.
            Watcher.SHChangeNotifyFree(msg.LParam)
        End If
        ' Every message ends with Result zero and a pass to the base handler.
        msg.Result = New IntPtr(0)
        MyBase.WndProc(msg)
    End Sub
End Class
