Public Class StartupTests

    <Fact>
    Public Sub LoadsByProgIdAndStartsOnTheEngine()
        Dim host As New Host
        Assert.Equal("37", host.AddIn.Key)
        Assert.Equal("EmailRedirect", host.AddIn.RegistryName)
        Assert.Equal("Mobile Email Redirect", host.AddIn.FriendlyName)
        Assert.Equal("", host.AddIn.User)
        Assert.Equal("1.0.0.0", host.AddIn.Version)
        Assert.Equal("37", Host.Setting("AddInId"))
        Assert.Equal(1, host.AddIn.YSStartup(host.Engine))
    End Sub

End Class
