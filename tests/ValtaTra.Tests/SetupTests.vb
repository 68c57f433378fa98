''' <summary>
''' Tests the SQL setup window against the running server. The first test checks that the instance
''' is found and that database creation is then enabled. The second test fills every table with one
''' row, runs the setup again, declines the overwrite question once, then accepts it, and expects
''' every row to survive. Results that appear later are polled with WaitFor.
''' </summary>
<Collection("Server")>
Public Class SetupTests

    <Fact>
    Public Sub Check_finds_the_running_instance_and_enables_database_creation()
        Dim setup As ValtaTra.FrmSQLSetup = Nothing
        ' The check may finish after the click returns, so its result is polled with WaitFor for
        ' up to 20 seconds.
        Drive(Sub()
                  setup = New ValtaTra.FrmSQLSetup()
                  setup.Show()
                  ClickOn(setup, "btnCheckSQL")
              End Sub)
        Assert.True(WaitFor(Function() Field(Of Label)(setup, "lblStatus").Text = "SQL Server yüklü."))
        Assert.True(OnUi(Function() Field(Of Button)(setup, "btnCreateDB").Enabled))
        OnUi(Sub() setup.Dispose())
    End Sub

    <Fact>
    Public Sub Second_setup_run_keeps_every_table_with_its_rows()
        ' The reset also leaves the single admin user, so Kullanicilar has one row like every
        ' other table.
        Dim id = Db.FreshBuilding("Kalıcı Apartman")
        Db.AddFlat(id, 1, "Kalıcı Malik")
        Db.Exec("INSERT INTO Site (SiteAdi) VALUES ('Kalıcı Site')")
        Db.Exec("INSERT INTO Aidatlar (DaireNo, ApartmanID, Tutar, Tarih) VALUES (1, @p0, 10, GETDATE())", id)
        Db.Exec("INSERT INTO Tahsilatlar (DaireNo, ApartmanID, Tutar, Tarih) VALUES (1, @p0, 10, GETDATE())", id)
        Db.Exec("INSERT INTO Giderler (Aciklama, Tutar, Tarih) VALUES ('Kalıcı Gider', 10, GETDATE())")
        Dim tables = {"Site", "Apartman", "Daireler", "Aidatlar", "Tahsilatlar", "Giderler", "Kullanicilar"}
        Dim setup As ValtaTra.FrmSQLSetup = Nothing
        ' "No" to the overwrite question cancels: the form stays open, ready for another try
        Dim texts = Drive(Sub()
                              setup = New ValtaTra.FrmSQLSetup()
                              setup.Show()
                              ClickOn(setup, "btnCreateDB")
                          End Sub, No)
        ' Cancelling must re-enable the create button so the setup can be tried again.
        Assert.True(WaitFor(Function() Field(Of Button)(setup, "btnCreateDB").Enabled))
        Assert.Equal("Kurulum iptal edildi.", OnUi(Function() Field(Of Label)(setup, "lblStatus").Text))
        Assert.True(OnUi(Function() setup.Visible AndAlso setup.DialogResult = DialogResult.None))
        ' Yes answers the overwrite question and Ok the completion message; together with the
        ' earlier No this makes three texts.
        texts.AddRange(Drive(Sub() ClickOn(setup, "btnCreateDB"), Yes, Ok))
        Assert.Equal(3, texts.Count)
        Assert.StartsWith("ZenleRioDB veritabanı zaten mevcut.", texts(0))
        Assert.StartsWith("ZenleRioDB veritabanı zaten mevcut.", texts(1))
        Assert.Equal("Kurulum tamamlandı!", texts(2))
        ' A second setup run, even after Yes, must keep exactly one row in each of the seven
        ' tables.
        Assert.All(tables, Sub(t) Assert.Equal(1, Db.Scalar("SELECT COUNT(*) FROM " & t)))
        Assert.Equal("Kalıcı Apartman", Db.Scalar("SELECT ApartmanAdi FROM Apartman"))
        OnUi(Sub() setup.Dispose())
    End Sub

End Class
