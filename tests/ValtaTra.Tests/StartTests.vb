''' <summary>
''' With no SQL Server reachable, the login window offers the setup: Yes opens the setup window and
''' leaves the login open, while No shows a message and disposes the login.
''' </summary>
<Trait("Server", "None")>
Public Class StartTests

    <Fact>
    Public Sub Without_SQL_Server_the_login_offers_the_setup_and_No_ends_the_program()
        Dim login As ValtaTra.FrmLogin = Nothing
        Dim texts = Drive(Sub()
                              login = New ValtaTra.FrmLogin()
                              login.Show()
                          End Sub, Yes, CloseIt)
        Assert.Equal({"SQL Server bulunamadı. Kurulum yapmak ister misiniz?", "SQL Kurulum"}, texts)
        Assert.True(OnUi(Function() login.Visible))
        OnUi(Sub() login.Dispose())

        texts = Drive(Sub()
                          login = New ValtaTra.FrmLogin()
                          login.Show()
                      End Sub, No, Ok)
        Assert.Equal({"SQL Server bulunamadı. Kurulum yapmak ister misiniz?", "Program SQL Server olmadan çalışamaz."}, texts)
        Assert.True(OnUi(Function() login.IsDisposed))
    End Sub

End Class
