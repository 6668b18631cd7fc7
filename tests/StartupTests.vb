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

End Class
