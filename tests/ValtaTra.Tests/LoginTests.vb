''' <summary>
''' Tests logging in through the real login window. The first test starts with no users and checks
''' that a login creates admin, hashes the password, opens the dashboard and writes the remembered
''' values to the settings file, and that closing the dashboard ends the program. The second test
''' checks that an empty password and a wrong password are refused.
''' </summary>
<Collection("Server")>
Public Class LoginTests

    ''' <summary>
    ''' The file where the login window keeps the remembered user and connection settings.
    ''' </summary>
    Private Shared ReadOnly LoginSettings As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZenleRio", "ayarlar.txt")

    <Fact>
    Public Sub Login_creates_admin_opens_the_dashboard_keeps_the_user_and_remembers_the_login()
        Db.FreshBuilding("Giriş Apt")
        ' With every user deleted, a successful login with admin / 1234 shows that the program
        ' creates that user itself.
        Db.Exec("DELETE FROM Kullanicilar")
        Dim login As ValtaTra.FrmLogin = Nothing
        ' No answers are queued, so any message would be recorded; the empty list below means the
        ' login showed none.
        Dim texts = Drive(Sub()
                              login = New ValtaTra.FrmLogin()
                              login.Show()
                              SetText(login, "txtUser", "admin")
                              SetText(login, "txtPass", "1234")
                              Field(Of CheckBox)(login, "chkRemember").Checked = True
                              Field(Of CheckBox)(login, "chkRememberDB").Checked = True
                              ClickOn(login, "btnLogin")
                          End Sub)
        Assert.Empty(texts)
        ' Single fails if an earlier test left a dashboard open.
        Dim dashboard = OnUi(Function() Application.OpenForms.OfType(Of ValtaTra.FrmDashboard)().Single())
        ' The login window must be hidden, not closed, while the dashboard is shown.
        Assert.True(OnUi(Function() dashboard.Visible AndAlso Not login.Visible))
        Assert.Equal("admin", Shared_("ModuleGenel", "AktifKullanici"))
        ' the password is kept as a salted hash, not as the text typed
        Assert.NotEqual("1234", Db.Scalar("SELECT Sifre FROM Kullanicilar WHERE KullaniciAdi = 'admin' AND Aktif = 1"))

        ' remembered for the next start, the password not in plain text
        Dim saved = File.ReadAllLines(LoginSettings)
        Assert.Contains("USERNAME=admin", saved)
        Assert.Contains("REMEMBER_DB=1", saved)
        Assert.DoesNotContain("PASSWORD=1234", saved)
        OnUi(Sub()
                 Using again As New ValtaTra.FrmLogin()
                     ' A new login window fills in the user, the password and the connection
                     ' string from the saved settings, even though no plain PASSWORD=1234 line was
                     ' stored.
                     Assert.Equal("admin", Field(Of TextBox)(again, "txtUser").Text)
                     Assert.Equal("1234", Field(Of TextBox)(again, "txtPass").Text)
                     Assert.Equal(Db.ConnectionString, Field(Of TextBox)(again, "txtConnStr").Text)
                 End Using
             End Sub)

        ' closing the dashboard ends the program, the hidden login with it
        OnUi(Sub() dashboard.Close())
        ' The hidden login window is disposed along with the dashboard.
        Assert.True(login.IsDisposed)
    End Sub

    <Fact>
    Public Sub Empty_fields_and_a_wrong_password_are_refused()
        ' The reset restores the admin / 1234 user, so the wrong password below is refused for its
        ' value and not for a missing user.
        Db.FreshBuilding("Giriş Apt")
        Dim login As ValtaTra.FrmLogin = Nothing
        Dim texts = Drive(Sub()
                              login = New ValtaTra.FrmLogin()
                              login.Show()
                              SetText(login, "txtUser", "admin")
                              ' A single space counts as an empty password.
                              SetText(login, "txtPass", " ")
                              ClickOn(login, "btnLogin")
                              SetText(login, "txtPass", "4321")
                              ClickOn(login, "btnLogin")
                          End Sub, Ok, Ok)
        Assert.Equal("Kullanıcı adı ve şifre boş olamaz", texts(0))
        ' Only the start of the message is fixed; more text may follow it.
        Assert.StartsWith("Giriş başarısız! Kullanıcı adı veya şifre hatalı.", texts(1))
        Assert.Empty(OnUi(Function() Application.OpenForms.OfType(Of ValtaTra.FrmDashboard)().ToList()))
        OnUi(Sub() login.Dispose())
    End Sub

End Class
