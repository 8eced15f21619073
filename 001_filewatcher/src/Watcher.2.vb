Imports System
Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms


Public Delegate Sub FileSystemEventHandler(ByVal sender As Object, ByVal e As FileSystemEventArgs)
Public Delegate Sub RenamedEventHandler(ByVal sender As Object, ByVal e As RenamedEventArgs)

''' <summary>
''' Listen to the events of the file system.
''' </summary>
Public Class Watcher
    Inherits Component

    Private _path As String = ""
    Private _nmwindow As NotifyMessageWindow
    Private _bNotificationAdded As Boolean = False

    ''' <summary>
    ''' Occurs when a file or directory in the specified Path is created.
    ''' </summary>
    Public Event FileCreated As FileSystemEventHandler
    ''' <summary>
    ''' Occurs when a file or directory in the specified Path is changed.
    ''' </summary>
    Public Event FileChanged As FileSystemEventHandler
    ''' <summary>
    ''' Occurs when a file or directory in the specified Path is deleted.
    ''' </summary>
    Public Event FileDeleted As FileSystemEventHandler
    ''' <summary>
    ''' Occurs when a file or directory in the specified Path is renamed.
    ''' </summary>
    Public Event FileRenamed As RenamedEventHandler

    Public Event DirRenamed As RenamedEventHandler
    ''' <summary>
    ''' Occurs when a file or directory in the specified Path is created.
    ''' </summary>
    Public Event DirCreated As FileSystemEventHandler
    ''' <summary>
    ''' Occurs when a file or directory in the specified Path is deleted.
    ''' </summary>
    Public Event DirDeleted As FileSystemEventHandler

    Private Const LMEM_FIXED As UInt32 = 0
    Private Const LMEM_ZEROINIT As UInt32 = 64
    Private Const LPTR As UInt32 = 64

    Public ReadOnly Property Path() As String
        Get
            Return _path
        End Get
    End Property

    ''' <summary>
    ''' Creates the message window before any registration, so its handle exists when
    ''' AddNotification passes it to the shell.
    ''' </summary>
    Private Sub New()
        _nmwindow = New NotifyMessageWindow(Me)
    End Sub

    ''' <summary>
    ''' The path is stored and the window created before the existence check, so a missing folder
    ''' throws only after both are done.
    ''' </summary>
    Public Sub New(ByVal path As String)
        Me.New()
        _path = path
        If Not Directory.Exists(path) Then
            Throw New Exception(String.Format("Directory '{0}' doesn't exist.", path))
        End If
    End Sub

    ''' <summary>
    ''' Add notification of changes inside the directory.
    ''' </summary>
    Public Sub AddNotification()
        Dim ne As SHCHANGENOTIFYENTRY
        'fill the structure with appropriate values
        ne = New SHCHANGENOTIFYENTRY
        ' All bits except the sign bit, so the shell reports every kind of change; only the kinds
        ' handled in WndProc raise events.
        ne.dwEventMask = Convert.ToInt32(SHCNE.SHCNE_ALLEVENTS)
        ' The structure carries a pointer, so the folder name is copied into native memory the
        ' shell can read.
        Dim strHandleStr As IntPtr = StringToHLocal(_path)
        ne.pszWatchDir = strHandleStr
        ' fRecursive is an Int32 field, so True has to be passed as 1; changes in subfolders are
        ' reported too.
        ne.fRecursive = BOOL(True)
        SHChangeNotifyRegister(_nmwindow.Hwnd, ne)
        ' Lets RemoveNotification and Dispose deregister only after a registration.
        _bNotificationAdded = True
    End Sub

    ''' <summary>
    ''' Remove notification of changes inside the directory.
    ''' </summary>
    Public Sub RemoveNotification()
        ' Calls made before AddNotification, or a second call, do nothing.
        If _bNotificationAdded Then
            SHChangeNotifyDeregister(_nmwindow.Hwnd)
            _bNotificationAdded = False
        End If
    End Sub

    <DllImport("coredll.dll")> _
    Private Shared Function LocalAlloc(ByVal uFlags As UInt32, ByVal uBytes As UInt32) As IntPtr
    End Function

    ''' <summary>
    ''' Two overloads: this one marshals the structure by reference, the next takes a raw pointer.
    ''' </summary>
    <DllImport("aygshell.dll")> _
    Friend Shared Function SHChangeNotifyRegister(ByVal hwnd As IntPtr, ByRef pshcne As SHCHANGENOTIFYENTRY) As Integer
    End Function

    <DllImport("aygshell.dll")> _
    Friend Shared Function SHChangeNotifyRegister(ByVal hwnd As IntPtr, ByVal pshcne As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Releases a notice delivered by the shell; the message window calls it once per handled
    ''' message.
    ''' </summary>
    <DllImport("aygshell.dll")> _
    Friend Shared Sub SHChangeNotifyFree(ByVal pshcne As IntPtr)
    End Sub

    <DllImport("aygshell.dll")> _
    Friend Shared Function SHChangeNotifyDeregister(ByVal hwnd As IntPtr) As Integer
    End Function

    Private Shared Function AllocHLocal(ByVal bytes As Integer) As IntPtr
        ' LMEM_FIXED is 0, so the flags equal LMEM_ZEROINIT (64) and the block comes back zeroed.
        Return LocalAlloc(LMEM_ZEROINIT Or LMEM_FIXED, bytes)
    End Function

    Private Shared Function StringToHLocal(ByVal s As String) As IntPtr
        ' No string gives a zero pointer and allocates nothing.
        If s Is Nothing Then
            Return IntPtr.Zero
        End If

        ' Two bytes per UTF-16 character plus a two-byte terminator; a 5-character path needs 12
        ' bytes.
        Dim bytes As Integer = (s.Length + 1) * 2
        Dim p As IntPtr = AllocHLocal(bytes)
        ' LocalAlloc returns zero when the allocation fails.
        If p = IntPtr.Zero Then
            Throw New OutOfMemoryException()
        End If

        ' Copies only s.Length characters; the last two bytes stay zero from the zeroed allocation
        ' and end the string.
        Marshal.Copy(s.ToCharArray(), 0, p, s.Length)
        Return p
    End Function

    Private Shared Function BOOL(ByVal value As Boolean) As Integer
        If value Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Events are raised under a lock on this instance, so handlers for one watcher never overlap;
    ''' overriding lets a subclass intercept.
    ''' </summary>
    Public Overridable Sub OnFileChanged(ByVal e As FileSystemEventArgs)
        SyncLock Me
            RaiseEvent FileChanged(Me, e)
        End SyncLock
    End Sub

    Public Overridable Sub OnDirCreated(ByVal e As FileSystemEventArgs)
        SyncLock Me
            RaiseEvent DirCreated(Me, e)
        End SyncLock
    End Sub

    Public Overridable Sub OnDirDeleted(ByVal e As FileSystemEventArgs)
        SyncLock Me
            RaiseEvent DirDeleted(Me, e)
        End SyncLock
    End Sub

    Public Overridable Sub OnFileCreated(ByVal e As FileSystemEventArgs)
        SyncLock Me
            RaiseEvent FileCreated(Me, e)
        End SyncLock
    End Sub

    Public Overridable Sub OnFileDeleted(ByVal e As FileSystemEventArgs)
        SyncLock Me
            RaiseEvent FileDeleted(Me, e)
        End SyncLock
    End Sub

    Public Overridable Sub OnFileRenamed(ByVal e As RenamedEventArgs)
        SyncLock Me
            RaiseEvent FileRenamed(Me, e)
        End SyncLock
    End Sub

    Public Overridable Sub OnDirRenamed(ByVal e As RenamedEventArgs)
        SyncLock Me
            RaiseEvent DirRenamed(Me, e)
        End SyncLock
    End Sub

    Private disposed As Boolean = False

    Public Overloads Sub Dispose()
        Dispose(True)
        ' This object will be cleaned up by the Dispose method.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Deregistration runs only when disposing is True; a call with False just marks the instance
    ''' disposed.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If (Not (Me.disposed)) Then
            If (disposing) Then
                ' Release disposable objects used by this instance here.
                If _bNotificationAdded Then RemoveNotification()
            End If
            ' Note that this is not thread safe.
        End If
        disposed = True
    End Sub

End Class
