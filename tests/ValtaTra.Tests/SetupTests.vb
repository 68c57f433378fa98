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
    Public Sub Second_setup_run_keeps_the_data_and_every_table_with_the_foreign_key()
        Db.FreshBuilding("Kalıcı Apartman")
        Dim setup As ValtaTra.FrmSQLSetup = Nothing
        Dim texts = Drive(Sub()
                              setup = New ValtaTra.FrmSQLSetup()
                              setup.Show()
                              ClickOn(setup, "btnCreateDB")
                          End Sub, Yes, Ok)
        Assert.Equal(2, texts.Count)
        Assert.StartsWith("ZenleRioDB veritabanı zaten mevcut.", texts(0))
        Assert.Equal("Kurulum tamamlandı!", texts(1))
        Assert.Equal(1, Db.Scalar("SELECT COUNT(*) FROM Apartman WHERE ApartmanAdi = @p0", "Kalıcı Apartman"))
        For Each table In {"Site", "Apartman", "Daireler", "Aidatlar", "Tahsilatlar", "Giderler", "Kullanicilar"}
            Assert.NotNull(Db.Scalar("SELECT COUNT(*) FROM " & table))
        Next
        Dim ex = Assert.Throws(Of SqlException)(Sub() Db.Exec("INSERT INTO Apartman (ApartmanAdi, SiteID) VALUES ('X', 999)"))
        Assert.Equal(547, ex.Number)
    End Sub

End Class
