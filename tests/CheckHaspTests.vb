Imports Aladdin.HASP
Imports Xunit

' The key check as a caller makes it; the stand-in has no key. One class, so that no two tests
' share settings.config at once.
Public Class CheckHaspTests
    ' With shadow copying off, where My.Application.Info.DirectoryPath points in the test host.
    Private ReadOnly setfile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(CheckHasp).Assembly.Location), "settings.config")

    Private Function CheckWithSettings(ByVal xml As String, ByRef logout As Integer) As CheckHasp.CheckHaspError
        IO.File.WriteAllText(setfile, xml)
        Try
            Dim check As New CheckHasp()
            CheckWithSettings = check.CheckHasp(1, 8)
            logout = check.HaspLogout()
        Finally
            IO.File.Delete(setfile)
        End Try
    End Function

    <Fact>
    Public Sub KeyCheckWithoutSettingsGoesToTheKey()
        Dim check As New CheckHasp()
        Assert.Equal(CheckHasp.CheckHaspError.ForTrial, check.CheckHasp(1, 8))
        Assert.Equal(CInt(HaspStatus.AlreadyLoggedOut), check.HaspLogout())
    End Sub

    <Fact>
    Public Sub SettingsPickFensabexOrTheBatchCode()
        Dim logout As Integer
        Assert.Equal(CheckHasp.CheckHaspError.OK, CheckWithSettings("<Settings><bCode>MYTZK</bCode><op>1</op></Settings>", logout))
        Assert.Equal(CInt(HaspStatus.ContainerNotFound), logout)
        Assert.Equal(CheckHasp.CheckHaspError.ForTrial, CheckWithSettings("<Settings><bCode>MYTZK</bCode><op>0</op></Settings>", logout))
    End Sub
End Class
