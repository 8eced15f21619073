' Stand-in for the device's sync tool, "SD Sync.exe", which the starter program launches. Each
' start appends one line to args.txt beside itself: the arguments it received, joined by a tab.
Imports System.IO
Imports System.Reflection
Imports System.Threading

Module SDSync
    Sub Main(ByVal args() As String)
        ' The starter names this file with backslashes, which Mono's Path does not split on.
        Dim exe As String = Assembly.GetEntryAssembly().Location.Replace("\"c, Path.DirectorySeparatorChar)
        Using log As New FileStream(Path.Combine(Path.GetDirectoryName(exe), "args.txt"), FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            ' The starter may start several copies at once: each waits for the others' lines.
            Do
                Try
                    log.Lock(0, Long.MaxValue)
                    Exit Do
                Catch ex As IOException
                    Thread.Sleep(50)
                End Try
            Loop
            log.Seek(0, SeekOrigin.End)
            Dim line As Byte() = Text.Encoding.UTF8.GetBytes(String.Join(vbTab, args) & vbLf)
            log.Write(line, 0, line.Length)
        End Using
    End Sub
End Module
