''' <summary>
''' Checks, through the AddIn, Engine and Setting that Host provides, that the add-in reports its
''' expected identity values and stored id, returns 1 from YSStartup, and writes a stopping line to
''' Log.txt on shutdown.
''' </summary>
Public Class StartupTests
    Inherits Host

    <Fact>
    Public Sub LoadsByProgIdAndStartsOnTheEngine()
        Assert.Equal("37", AddIn.Key)
        Assert.Equal("EmailRedirect", AddIn.RegistryName)
        Assert.Equal("Mobile Email Redirect", AddIn.FriendlyName)
        Assert.Equal("", AddIn.User)
        Assert.Equal("1.0.0.0", AddIn.Version)
        Assert.Equal("37", Setting("AddInId"))
        Assert.Equal(1, AddIn.YSStartup(Engine))
    End Sub

    <Fact>
    Public Sub ShutdownLogsThatItStops()
        Dim log As String = IO.Path.Combine(ElnetoShared.CYSUtil.YSUtil_GetAppDataFolder, "Log.txt")
        ' Deleting the log first means any text read back was written during YSShutdown.
        IO.File.Delete(log)
        AddIn.YSShutdown()
        ' Only the line's ending, including CRLF, is compared, so whatever precedes the message is
        ' not checked.
        Assert.EndsWith(" EmailRedirect Shutdown: EmailRedirect is stopping" & vbCrLf, IO.File.ReadAllText(log))
    End Sub

End Class
