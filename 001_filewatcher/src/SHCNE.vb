Imports System


'it's only a part of the list, and only for the watcher
Public Enum SHCNE As Integer
    ''' <summary>
    ''' RENAME and RENAMEITEM share 1, so WndProc treats id 1 as a file rename.
    ''' </summary>
    SHCNE_RENAME = 1
    SHCNE_RENAMEITEM = 1
    SHCNE_CREATE = 2
    SHCNE_DELETE = 4
    SHCNE_MKDIR = 8
    SHCNE_RMDIR = 16
    SHCNE_MEDIAINSERTED = 32
    SHCNE_MEDIAREMOVED = 64
    SHCNE_DRIVEREMOVED = 128
    SHCNE_DRIVEADD = 256
    SHCNE_NETSHARE = 512
    SHCNE_NETUNSHARE = 1024
    SHCNE_ATTRIBUTES = 2048
    SHCNE_UPDATEDIR = 4096
    SHCNE_UPDATEITEM = 8192
    SHCNE_SERVERDISCONNECT = 16384
    SHCNE_UPDATEIMAGE = &H8000
    SHCNE_DRIVEADDGUI = &H10000
    SHCNE_RENAMEFOLDER = &H20000
    ''' <summary>
    ''' Every bit except the sign bit, used as the mask that requests all kinds.
    ''' </summary>
    SHCNE_ALLEVENTS = &H7FFFFFFF
End Enum
