''' <summary>
''' Declared in namespace filewatcher, so inside it these names refer to this class, not the
''' System.IO type.
''' </summary>
Public Class FileSystemEventArgs
    Private _fullPath As String
    Private _name As String
    Sub New(ByVal directory As String, ByVal name As String)
        _fullPath = ""
        _name = ""
        _name = name
        ' A separator is added only when missing: "\Temp" and "a.txt" give "\Temp\a.txt", and
        ' "\Temp\" is used unchanged.
        If directory.EndsWith("\") Then
            ' do nothing
        Else
            directory = directory + "\"
        End If
        _fullPath = directory + name
    End Sub

    Public ReadOnly Property FullPath() As String
        Get
            Return _fullPath
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

End Class

''' <summary>
''' The new path arrives already full. The old full path is built from the directory and the old
''' name.
''' </summary>
Public Class RenamedEventArgs
    Private _newFullPath As String
    Private _oldFullPath As String
    Private _oldName As String
    Sub New(ByVal directory As String, ByVal newFullPath As String, ByVal oldName As String)
        _newFullPath = newFullPath
        _oldName = oldName

        If directory.EndsWith("\") Then
            ' do nothing
        Else
            directory = directory & "\"
        End If

        _oldFullPath = directory & oldName
    End Sub

    Public ReadOnly Property OldFullPath() As String
        Get
            Return _oldFullPath
        End Get
    End Property

    Public ReadOnly Property NewFullPath() As String
        Get
            Return _newFullPath
        End Get
    End Property

    Public ReadOnly Property OldName() As String
        Get
            Return _oldName
        End Get
    End Property
End Class
