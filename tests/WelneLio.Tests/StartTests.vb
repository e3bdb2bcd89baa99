''' <summary>The start: the template's site, which carries no registration key, is refused, and the reason is reported.</summary>
Public Class StartTests
    <Fact>
    Public Sub RefusesSiteWithInvalidRegistrationKey()
        Dim oConfigMgr As New ConfigMgr(AppDomain.CurrentDomain.BaseDirectory)
        Assert.True(oConfigMgr.LoadConfig())
        Dim oSettings As Config = oConfigMgr.GetSiteConfig(0)

        Assert.False(Program.RegistrationValid(oConfigMgr, oSettings))
        Assert.Equal("Invalid Registration Code", oConfigMgr.msRegistrationError)
    End Sub
End Class
