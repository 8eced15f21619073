Public Class StarterTests

    <Fact>
    Public Sub StartsSdSyncOnceForEachComputerOfTheCard()
        Dim pf As String = NewFolder(), card As String = NewFolder()
        Dim sync As String = Path.Combine(pf, "SD Sync")
        Directory.CreateDirectory(sync)
        ' Appending the sync folder's full path to the card folder mirrors that path under the
        ' card.
        Directory.CreateDirectory(card & sync)
        ' Both files end in a line break, as an editor saves them.
        File.WriteAllText(Path.Combine(sync, "SD Path.txt"), card & vbCrLf)
        File.WriteAllText(Path.Combine(card & sync, "Identity.txt"), "CARD-7" & vbCrLf)
        File.WriteAllText(Path.Combine(sync, "sdsync.dat"),
            "<SDSync><Computer SDID=""CARD-7"" LogFileName=""home.log"" />" &
            "<Computer SDID=""CARD-8"" LogFileName=""other.log"" />" &
            "<Computer SDID=""CARD-7"" LogFileName=""office.log"" /></SDSync>")
        File.Copy(Path.Combine(Output("stubs/SDSync"), "SD Sync.exe"), Path.Combine(sync, "SD Sync.exe"))

        Dim info As ProcessStartInfo = MonoRun(Path.Combine(Output("002_FWStarterprogram/src"), "FWStarterprogram.exe"))
        info.EnvironmentVariables("WINCE_PROGRAM_FILES") = pf
        Process.Start(info).WaitForExit(30000)

        Dim args As String = Path.Combine(sync, "args.txt")
        WaitFor(Function() LinesOf(args).Length >= 2)
        ' The extra second lets any unwanted third start append its line before the check.
        Threading.Thread.Sleep(1000)
        ' Sorted because copies may append in either order.
        Assert.Equal({card & vbTab & pf & "\SD Sync\home.log", card & vbTab & pf & "\SD Sync\office.log"},
                     LinesOf(args).OrderBy(Function(l) l).ToArray())
    End Sub

End Class
