''' <summary>
''' One filewatcher.exe, started as the README says on a folder that already holds the items the
''' jobs change, and kept running for all of them.
''' </summary>
Public Class WatcherRun
    Implements IDisposable

    ''' <summary>
    ''' Log lies beside the watched folder, not inside it, so the watcher's own writes to the log
    ''' happen outside the folder it watches.
    ''' </summary>
    Public ReadOnly Folder As String, Log As String
    Private ReadOnly _process As Process

    Public Sub New()
        Dim dir As String = NewFolder()
        Folder = Path.Combine(dir, "watched")
        Log = Path.Combine(dir, "log.txt")
        ' These items exist before the watcher starts, so the delete, rename and edit tests act on
        ' items it already knew; "sub" is the subfolder the subfolder test writes into.
        For Each sub_ As String In {"deldir", "rendir", "sub"}
            Directory.CreateDirectory(Path.Combine(Folder, sub_))
        Next
        For Each name As String In {"edit.txt", "del.txt", "ren.txt"}
            File.WriteAllText(Path.Combine(Folder, name), "before")
        Next
        ' A fresh copy of the program gets the folder and the log as its two arguments.
        _process = Process.Start(MonoRun(Path.Combine(CopyOfFilewatcher(), "filewatcher.exe"), Folder, Log))
        ' The folder is watched once a change in it reaches the log.
        Dim probe As Integer = 0
        ' Each try, for up to 60 seconds, writes a new probe file (probe1.txt, probe2.txt, ...)
        ' and gives it 2 seconds to be logged, so a probe written before watching began is
        ' followed by one that can be seen.
        WaitFor(Function()
                    probe += 1
                    File.WriteAllText(Path.Combine(Folder, "probe" & probe & ".txt"), "")
                    Return WaitFor(Function() LinesOf(Log).Length > 0, 2)
                End Function, 60)
    End Sub

    ''' <summary>
    ''' Waits for the log line of a change to the item name (and newName, for a rename) in the folder.
    ''' </summary>
    Function Logged(ByVal kind As String, ByVal name As String, Optional ByVal newName As String = Nothing) As Boolean
        ' For example, kind "RenFile", name "ren.txt" and newName "renamed.txt" expect <Upd
        ' Kind="RenFile" Path="<Folder>/ren.txt" newPath="<Folder>/renamed.txt" />, matched as a
        ' whole line.
        Dim line As String = "<Upd Kind=""" & kind & """ Path=""" & Folder & "/" & name &
            If(newName Is Nothing, "", """ newPath=""" & Folder & "/" & newName) & """ />"
        ' Gives False after the default 20 seconds, which fails the caller's Assert.True.
        Return WaitFor(Function() LinesOf(Log).Contains(line))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The program does not end by itself, so it is killed once the fixture's tests are done.
        _process.Kill()
    End Sub
End Class

''' <summary>
''' xUnit builds one WatcherRun for all facts here and disposes it after them, so the tests share
''' the folder and log and each touches its own names.
''' </summary>
Public Class FilewatcherTests
    Implements IClassFixture(Of WatcherRun)

    Private ReadOnly _run As WatcherRun, _w As String

    Public Sub New(ByVal run As WatcherRun)
        _run = run
        _w = run.Folder
    End Sub

    <Fact>
    Public Sub LogsFileCreated()
        File.WriteAllText(_w & "/new.txt", "x")
        Assert.True(_run.Logged("NewFile", "new.txt"))
        ' The line stays well-formed XML whatever the name holds.
        File.WriteAllText(_w & "/R&D.txt", "x")
        ' The ampersand must show up escaped in the Path attribute.
        Assert.True(_run.Logged("NewFile", "R&amp;D.txt"))
    End Sub

    <Fact>
    Public Sub LogsFileWritten()
        File.AppendAllText(_w & "/edit.txt", "after")
        Assert.True(_run.Logged("EditFile", "edit.txt"))
    End Sub

    <Fact>
    Public Sub LogsFileDeleted()
        File.Delete(_w & "/del.txt")
        Assert.True(_run.Logged("DelFile", "del.txt"))
    End Sub

    <Fact>
    Public Sub LogsFileRenamed()
        ' File.Move on Mono links the new name and unlinks the old one; Directory.Move renames.
        Directory.Move(_w & "/ren.txt", _w & "/renamed.txt")
        Assert.True(_run.Logged("RenFile", "ren.txt", "renamed.txt"))
    End Sub

    <Fact>
    Public Sub LogsFolderCreated()
        Directory.CreateDirectory(_w & "/newdir")
        Assert.True(_run.Logged("NewDir", "newdir"))
    End Sub

    <Fact>
    Public Sub LogsFolderDeleted()
        Directory.Delete(_w & "/deldir")
        Assert.True(_run.Logged("DelDir", "deldir"))
    End Sub

    <Fact>
    Public Sub LogsFolderRenamed()
        Directory.Move(_w & "/rendir", _w & "/renameddir")
        Assert.True(_run.Logged("RenDir", "rendir", "renameddir"))
    End Sub

    <Fact>
    Public Sub LogsChangesInSubfolders()
        ' The folder's own line is awaited before anything is written into it.
        Directory.CreateDirectory(_w & "/later")
        Assert.True(_run.Logged("NewDir", "later"))
        File.WriteAllText(_w & "/later/a.txt", "x")
        File.WriteAllText(_w & "/sub/b.txt", "x")
        Assert.True(_run.Logged("NewFile", "later/a.txt"))
        Assert.True(_run.Logged("NewFile", "sub/b.txt"))
    End Sub

    <Fact>
    Public Sub LeavesOutExcludedPaths()
        ' The excluded changes come before a plain file, so once that file's line appears the
        ' earlier changes have had time to reach the log.
        Directory.CreateDirectory(_w & "/WMDRM")
        File.WriteAllText(_w & "/WMDRM/x.txt", "x")
        File.WriteAllText(_w & "/after-exclusion.txt", "x")
        Assert.True(_run.Logged("NewFile", "after-exclusion.txt"))
        Assert.DoesNotContain(LinesOf(_run.Log), Function(l) l.Contains("WMDRM"))
    End Sub

End Class

Public Class FilewatcherStartTests

    <Fact>
    Public Sub FirstStartWritesExclusionsAndAnEmptyLog()
        ' A fresh copy means exclusion.txt does not exist yet.
        Dim app As String = CopyOfFilewatcher(), dir As String = NewFolder()
        Dim log As String = Path.Combine(dir, "log.txt")
        Dim p As Process = Process.Start(MonoRun(Path.Combine(app, "filewatcher.exe"), dir, log))
        Dim exclusions As String = Path.Combine(app, "exclusion.txt")
        ' The exclusion file is awaited before the kill, since the program would otherwise keep
        ' running.
        Assert.True(WaitFor(Function() LinesOf(exclusions).Any(Function(l) l.Contains("WMDRM"))))
        p.Kill()
        ' Only the trimmed "<Ex" lines count, and exactly these two in this order.
        Assert.Equal({"<Ex Path=""Program Files\Spb Insight"" />", "<Ex Path=""WMDRM"" />"},
                     LinesOf(exclusions).Select(Function(l) l.Trim()).Where(Function(l) l.StartsWith("<Ex")).ToArray())
        ' FileInfo.Length throws for a missing file, so this also checks that the log was created.
        Assert.Equal(0L, New FileInfo(log).Length)
    End Sub

    <Fact>
    Public Sub MissingFolderIsLoggedAndEndsTheProgram()
        Dim dir As String = NewFolder()
        ' The "missing" folder is never created.
        Dim missing As String = Path.Combine(dir, "missing"), log As String = Path.Combine(dir, "log.txt")
        Dim p As Process = Process.Start(MonoRun(Path.Combine(CopyOfFilewatcher(), "filewatcher.exe"), missing, log))
        ' The program must end on its own within 30 seconds.
        Assert.True(p.WaitForExit(30000))
        ' The whole log is the one exception line naming the full path.
        Assert.Equal({"<Exc Message=""Directory '" & missing & "' doesn't exist."" />"}, LinesOf(log))
    End Sub

    <Fact>
    Public Sub FewerThanTwoArgumentsEndsAtOnceAndWritesNothing()
        Dim app As String = CopyOfFilewatcher(), dir As String = NewFolder()
        ' With only one argument, neither exclusion.txt in the app folder nor a log in dir may
        ' appear.
        Dim before As String() = Directory.GetFiles(app)
        Dim p As Process = Process.Start(MonoRun(Path.Combine(app, "filewatcher.exe"), dir))
        Assert.True(p.WaitForExit(30000))
        Assert.Equal(before, Directory.GetFiles(app))
        Assert.Empty(Directory.GetFileSystemEntries(dir))
    End Sub

End Class
