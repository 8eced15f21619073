Namespace Program
''' <summary>
''' Routes each Watcher event to the matching Logger method.
''' </summary>
Class NotifyEvents

    Private _logger As Logger
    Private _watcher As Watcher


    ReadOnly Property watcher() As Watcher
        Get
            Return _watcher
        End Get
    End Property

    ReadOnly Property logger() As Logger
        Get
            Return _logger
        End Get
    End Property

    Public Sub New(ByVal logger As Logger, ByVal sDirPath As String)
        _watcher = New Watcher(sDirPath)
        _logger = logger

        AddHandler _watcher.FileChanged, AddressOf vFileChanged
        AddHandler _watcher.FileDeleted, AddressOf vFileDeleted
        AddHandler _watcher.FileCreated, AddressOf vFileCreated
        AddHandler _watcher.DirDeleted, AddressOf vDirDeleted
        AddHandler _watcher.DirCreated, AddressOf vDirCreated
        AddHandler _watcher.DirRenamed, AddressOf vDirRenamed
        AddHandler _watcher.FileRenamed, AddressOf vFileRenamed
    End Sub

    ''' <summary>
    ''' The relative Name, not FullPath, is what gets logged and matched against the exclusions.
    ''' </summary>
    Sub vFileChanged(ByVal sender As Object, ByVal e As FileSystemEventArgs)
        _logger.vLogFileEdit(e.Name)

    End Sub

    Sub vFileDeleted(ByVal sender As Object, ByVal e As FileSystemEventArgs)
        _logger.vLogFileDelete(e.Name)
    End Sub

    Sub vFileCreated(ByVal sender As Object, ByVal e As FileSystemEventArgs)
        _logger.vLogFileCreate(e.Name)
    End Sub

    Sub vDirDeleted(ByVal sender As Object, ByVal e As FileSystemEventArgs)
        _logger.vLogDirDelete(e.Name)
    End Sub

    Sub vDirCreated(ByVal sender As Object, ByVal e As FileSystemEventArgs)
        _logger.vLogDirCreate(e.Name)
    End Sub

    Sub vDirRenamed(ByVal sender As Object, ByVal e As RenamedEventArgs)
        ' The old path is passed as a relative name and the new one as a full path, so the two
        ' attributes of a rename entry differ in form.
        _logger.vLogDirRename(e.OldName, e.NewFullPath)


    End Sub

    Sub vFileRenamed(ByVal sender As Object, ByVal e As RenamedEventArgs)
        _logger.vLogFileRename(e.OldName, e.NewFullPath)
    End Sub


End Class
End Namespace
