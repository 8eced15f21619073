''' <summary>
''' Starts the built programs the way the README does, on folders each test makes.
''' </summary>
Module Programs

    ''' <summary>
    ''' The output folder of a project of this repository, built in the same configuration as
    ''' the tests (tests/bin/Debug/net48 gives Debug).
    ''' </summary>
    Function Output(ByVal projectFolder As String) As String
        Dim testBin As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Dim root As String = testBin.Parent.Parent.Parent.Parent.FullName
        Return Path.Combine(root, projectFolder, "bin", testBin.Parent.Name, "net48")
    End Function

    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A copy of filewatcher's output in a new folder, so that each start is a first start.
    ''' </summary>
    Function CopyOfFilewatcher() As String
        Dim app As String = NewFolder()
        For Each f As String In Directory.GetFiles(Output("001_filewatcher/src"))
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)))
        Next
        Return app
    End Function

    ''' <summary>
    ''' How the README starts a program under Mono.
    ''' </summary>
    Function MonoRun(ByVal exe As String, ByVal ParamArray args() As String) As ProcessStartInfo
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return info
    End Function

    ''' <summary>
    ''' Polls until the condition holds, for at most the given seconds.
    ''' </summary>
    Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < deadline
            If condition() Then Return True
            Threading.Thread.Sleep(200)
        End While
        Return condition()
    End Function

    Function LinesOf(ByVal file As String) As String()
        If Not IO.File.Exists(file) Then Return New String() {}
        Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd().Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.TrimEnd(ControlChars.Cr)).ToArray()
        End Using
    End Function

End Module
