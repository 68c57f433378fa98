''' <summary>
''' Tests two screens reached from the dashboard: the expense form and the settings form. Each test
''' first resets the database with Db.FreshBuilding, then fills and clicks the form inside Drive,
''' which answers each modal message in turn and returns its text. The results are then checked in
''' the database through Db.Scalar, and in the settings file whose path comes from the program's
''' SettingsFile field.
''' </summary>
<Collection("Server")>
Public Class ExpenseAndSettingsTests

    <Fact>
    Public Sub An_expense_is_saved_and_a_bad_amount_shows_the_error()
        ' The reset also empties Giderler, so the count checked at the end covers only this test's
        ' rows.
        Db.FreshBuilding("Gider Apt")
        Dim texts As List(Of String) = Nothing
        OnScreen(Of ValtaTra.FrmGiderGir)("gider_gir",
            Sub(frm)
                texts = Drive(Sub()
                                  SetText(frm, "txtAciklama", "Temizlik")
                                  ' A non-numeric amount makes the first save fail with a message
                                  ' beginning "Hata: ", which the first Ok answers.
                                  SetText(frm, "txtTutar", "yüz")
                                  ClickOn(frm, "btnKaydet")
                                  SetText(frm, "txtTutar", "125")
                                  ' The time 10:30 is set on purpose: the check below expects the
                                  ' stored Tarih to be midnight of 1 February, so no time of day
                                  ' may be saved.
                                  Field(Of DateTimePicker)(frm, "dtpTarih").Value = New Date(2026, 2, 1, 10, 30, 0)
                                  ClickOn(frm, "btnKaydet")
                              End Sub, Ok, Ok)
            End Sub)
        Assert.StartsWith("Hata: ", texts(0))
        Assert.Equal("Gider kaydedildi!", texts(1))
        Assert.Equal(125D, CDec(Db.Scalar("SELECT Tutar FROM Giderler WHERE Aciklama = 'Temizlik'")))
        Assert.Equal(New Date(2026, 2, 1), CDate(Db.Scalar("SELECT Tarih FROM Giderler")))
        ' A count of 1 shows that the refused first save wrote no row.
        Assert.Equal(1, Db.Scalar("SELECT COUNT(*) FROM Giderler"))
    End Sub

    <Fact>
    Public Sub Settings_save_theme_and_server_and_change_the_logged_in_user_refusing_empty_or_taken_names()
        Db.FreshBuilding("Ayar Apt")
        ' A second active user makes "diger" a taken name for the rename attempt below.
        Db.Exec("INSERT INTO Kullanicilar (KullaniciAdi, Sifre, Yetki, Aktif, KayitTarihi) VALUES ('diger', 'x', 'User', 1, GETDATE())")
        ' Read from the program's shared SettingsFile field; the Finally block deletes the file so
        ' later tests start without a saved theme or user.
        Dim settings = CStr(Shared_("ModuleGenel", "SettingsFile"))
        Dim dash = LoggedIn()
        Try
            ' the plain password of an earlier database is replaced by its hash at the first login
            Assert.Equal(0, Db.Scalar("SELECT COUNT(*) FROM Kullanicilar WHERE Sifre = '1234'"))
            Dim frm = Open(Of ValtaTra.FrmAyarlar)(dash, "ayarlar")
            Dim texts = Drive(Sub()
                                  ' The user and password boxes are still empty here, so this save
                                  ' is expected to be refused with "Kullanıcı adı ve şifre boş
                                  ' olamaz.".
                                  Field(Of ComboBox)(frm, "cmbTema").SelectedItem = "Blue"
                                  SetText(frm, "txtVeritabani", "localhost\SQLEXPRESS")
                                  ClickOn(frm, "btnKaydet")
                              End Sub, Ok)
            ' a refused save writes no settings
            Assert.False(File.Exists(settings) AndAlso File.ReadAllText(settings).Contains("THEME=Blue"))
            texts.AddRange(Drive(Sub()
                                     ' "diger" already exists, which gives the second, "already
                                     ' taken" message.
                                     SetText(frm, "txtUser", "diger")
                                     SetText(frm, "txtPass", "9999")
                                     ClickOn(frm, "btnKaydet")
                                     ' A free name with password 9999 saves; the logged-in admin
                                     ' row is renamed to yonetici, not copied, so no admin row
                                     ' remains.
                                     SetText(frm, "txtUser", "yonetici")
                                     ClickOn(frm, "btnKaydet")
                                 End Sub, Ok, Ok))
            Assert.Equal({"Kullanıcı adı ve şifre boş olamaz.", "Bu kullanıcı adı zaten mevcut. Başka bir ad seçin.",
                          "Ayarlar ve kullanıcı bilgileri kaydedildi."}, texts)
            Dim stored = CStr(Db.Scalar("SELECT Sifre FROM Kullanicilar WHERE KullaniciAdi = 'yonetici'"))
            Assert.NotEqual("9999", stored)
            ' SifreDogru checks the typed password against the stored hash, proving the hash
            ' belongs to "9999".
            Assert.True(CBool(CallShared("ModuleGenel", "SifreDogru", "9999", stored)))
            Assert.Equal(0, Db.Scalar("SELECT COUNT(*) FROM Kullanicilar WHERE KullaniciAdi = 'admin'"))
            Assert.Equal("yonetici", Shared_("ModuleGenel", "AktifKullanici"))
            Dim saved = File.ReadAllLines(settings)
            Assert.Contains("THEME=Blue", saved)
            Assert.Contains("DBSERVER=localhost\SQLEXPRESS", saved)
            ' Saving the Blue theme must repaint the open dashboard in AliceBlue at once.
            Assert.Equal(Color.AliceBlue.ToArgb(), OnUi(Function() dash.BackColor.ToArgb()))
        Finally
            File.Delete(settings)
            Quit(dash)
        End Try
    End Sub

End Class
