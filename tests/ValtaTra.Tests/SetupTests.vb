<Collection("Server")>
Public Class SetupTests

    <Fact>
    Public Sub Check_finds_the_running_instance_and_enables_database_creation()
        Dim setup As ValtaTra.FrmSQLSetup = Nothing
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
        Dim id = Db.FreshBuilding("Kalıcı Apartman")
        Db.AddFlat(id, 1, "Kalıcı Malik")
        Db.Exec("INSERT INTO Site (SiteAdi) VALUES ('Kalıcı Site')")
        Db.Exec("INSERT INTO Aidatlar (DaireNo, ApartmanID, Tutar, Tarih) VALUES (1, @p0, 10, GETDATE())", id)
        Db.Exec("INSERT INTO Tahsilatlar (DaireNo, ApartmanID, Tutar, Tarih) VALUES (1, @p0, 10, GETDATE())", id)
        Db.Exec("INSERT INTO Giderler (Aciklama, Tutar, Tarih) VALUES ('Kalıcı Gider', 10, GETDATE())")
        Dim tables = {"Site", "Apartman", "Daireler", "Aidatlar", "Tahsilatlar", "Giderler", "Kullanicilar"}
        Dim setup As ValtaTra.FrmSQLSetup = Nothing
        Dim texts = Drive(Sub()
                              setup = New ValtaTra.FrmSQLSetup()
                              setup.Show()
                              ClickOn(setup, "btnCreateDB")
                          End Sub, Yes, Ok)
        Assert.Equal(2, texts.Count)
        Assert.StartsWith("ZenleRioDB veritabanı zaten mevcut.", texts(0))
        Assert.Equal("Kurulum tamamlandı!", texts(1))
        Assert.All(tables, Sub(t) Assert.Equal(1, Db.Scalar("SELECT COUNT(*) FROM " & t)))
        Assert.Equal("Kalıcı Apartman", Db.Scalar("SELECT ApartmanAdi FROM Apartman"))
        OnUi(Sub() setup.Dispose())
    End Sub

End Class
