Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' Sequential layout must match the native field order; the folder is passed as a pointer.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Friend Structure SHCHANGENOTIFYENTRY
    Public dwEventMask As Int32
    Public pszWatchDir As IntPtr  'duleziite, aby tu bola link address v kodovom
    'mode.. PTR a pointer je tu IntPtr Dufam, ze to Marshal vyriesil
    Public fRecursive As Int32
End Structure

''' <summary>
''' Field order mirrors the native notice read by PtrToStructure; item fields are 32-bit pointers.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Friend Structure FILECHANGENOTIFY
    Public dwRefCount As Int32
    Public cbSize As Int32
    Public wEventId As Int32
    Public uFlags As UInt32
    Public dwItem1 As Int32
    Public dwItem2 As Int32
    Public dwAttributes As Int32
    Public dwLowDateTime As Int32
    Public dwHighDateTime As Int32
    Public nFileSize As UInt32
End Structure
