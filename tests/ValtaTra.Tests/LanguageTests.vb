''' <summary>
''' Tests the program's language lookup and the login's language box without a database; the Trait
''' keeps these tests out of the Server collection and its fixture. The shared CurrentLang field is
''' changed directly and restored afterwards.
''' </summary>
<Trait("Server", "None")>
Public Class LanguageTests

    <Fact>
    Public Sub GetText_falls_back_to_Turkish_then_to_the_key_while_L_does_not_cross_languages()
        ' CurrentLang is a shared field that other tests also read, so its value is saved here and
        ' restored in Finally.
        Dim saved = Shared_("ModuleLanguage", "CurrentLang")
        Try
            Shared_("ModuleLanguage", "CurrentLang") = "EN"
            Assert.Equal("Dashboard", CallShared("ModuleLanguage", "GetText", "title_dashboard"))
            ' An unknown key comes back unchanged as its own text.
            Assert.Equal("xyz", CallShared("ModuleLanguage", "GetText", "xyz"))
            Assert.Equal("Total Debt", CallShared("ModuleLanguage", "L", "toplam_borc"))
            Shared_("ModuleLanguage", "CurrentLang") = "DE"
            ' GetText knows only "EN" as English; L takes every value but "TR" as English
            Assert.Equal("Kontrol Paneli", CallShared("ModuleLanguage", "GetText", "title_dashboard"))
            Assert.Equal("Dashboard", CallShared("ModuleLanguage", "L", "title_dashboard"))
        Finally
            Shared_("ModuleLanguage", "CurrentLang") = saved
        End Try
    End Sub

    <Fact>
    Public Sub Login_language_box_switches_tagged_texts_and_saves_LANG()
        ' The same ApplicationData\ZenleRio\ayarlar.txt file that LoginTests reads.
        Dim settings = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZenleRio", "ayarlar.txt")
        OnUi(Sub()
                 Using frm As New ValtaTra.FrmLogin()
                     Dim lang = Field(Of ComboBox)(frm, "cmbLang")
                     ' Index 0 selects Turkish and index 1 English; each change must retranslate
                     ' the tagged controls at once.
                     lang.SelectedIndex = 0
                     Assert.Equal("Giriş", Field(Of Button)(frm, "btnLogin").Text)
                     lang.SelectedIndex = 1
                     Assert.Equal("Login", Field(Of Button)(frm, "btnLogin").Text)
                     Assert.Equal("Remember me", Field(Of CheckBox)(frm, "chkRemember").Text)
                     Assert.Equal("User Login", Field(Of Label)(frm, "lblTitle").Text)
                     ' Switching to English writes LANG=EN to the settings file straight away,
                     ' without any save button.
                     Assert.Contains("LANG=EN", IO.File.ReadAllLines(settings))
                     lang.SelectedIndex = 0
                     Assert.Equal("Kullanıcı Girişi", Field(Of Label)(frm, "lblTitle").Text)
                 End Using
             End Sub)
    End Sub

End Class
