Public Class LoggerTests

    ''' <summary>
    ''' exclusion.txt holds "WMDRM": a path is left out only where the entry stands after its first
    ''' character, whatever its case, and a rename is judged by its old path alone.
    ''' </summary>
    <Fact>
    Public Sub ExclusionRule()
        Dim log As String = Path.Combine(NewFolder(), "log.txt")
        Dim logger As New filewatcher.Logger(log)
        logger.vLogFileCreate("WMDRM\a.txt")
        logger.vLogFileCreate("\wmdrm\b.txt")
        logger.vLogDirDelete("\Windows\WMDRM")
        logger.vLogFileRename("\WMDRM\c.txt", "\c.txt")
        logger.vLogDirRename("\d", "\WMDRM\d")
        Assert.Equal({"<Upd Kind=""NewFile"" Path=""WMDRM\a.txt"" />",
                      "<Upd Kind=""RenDir"" Path=""\d"" newPath=""\WMDRM\d"" />"}, LinesOf(log))
    End Sub

End Class
