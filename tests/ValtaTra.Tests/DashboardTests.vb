''' <summary>
''' Checks the dashboard's four figure labels, its debtor grid and its menu buttons against data
''' seeded through Db. Boxes reads lblToplamDaire, lblBorcluDaire, lblTahsilat and lblToplamBorc, in
''' that order, as decimals on the UI thread. Each test quits the dashboard in a Finally block, so a
''' failed assertion does not leave it open for the next test in the collection.
''' </summary>
<Collection("Server")>
Public Class DashboardTests

    Private Shared Function Boxes(dash As ValtaTra.FrmDashboard) As Decimal()
        Return OnUi(Function() {"lblToplamDaire", "lblBorcluDaire", "lblTahsilat", "lblToplamBorc"}.
                        Select(Function(n) Decimal.Parse(Field(Of Label)(dash, n).Text)).ToArray())
    End Function

    <Fact>
    Public Sub Boxes_and_debtor_list_follow_a_payment_and_a_debt_change()
        Dim id = Db.FreshBuilding("Panel Apt")
        Db.AddFlat(id, 1, "Borçlu Bey", 100D)
        Db.AddFlat(id, 2, "Temiz Hanım")
        Db.Exec("INSERT INTO Tahsilatlar (DaireNo, ApartmanID, Tarih, Tutar) VALUES (2, @p0, GETDATE(), 40)", id)
        Dim dash = LoggedIn()
        Try
            Check_boxes_and_list(dash, id)
        Finally
            Quit(dash)
        End Try
    End Sub

    Private Shared Sub Check_boxes_and_list(dash As ValtaTra.FrmDashboard, id As Integer)
        ' At the start there are two flats, one with a debt of 100, and a payment of 40 on flat 2,
        ' giving 2, 1, 40 and 100.
        Assert.Equal({2D, 1D, 40D, 100D}, Boxes(dash))
        Dim grid = Field(Of DataGridView)(dash, "dgvBorclular")
        Assert.Equal({"Borçlu Bey"}, OnUi(Function() Column(grid, "Malik")))
        Assert.Equal({"Apartman Adı", "Daire No", "Malik", "Toplam Borç", "Son Ödeme"},
                     OnUi(Function() grid.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText).ToArray()))

        ' a payment through the dashboard's own button; the figures follow when its screen closes
        Dim texts = Drive(Sub() MenuButton(dash, "tahsilat_yap").PerformClick(),
                          Sub(f)
                              ' The flat is chosen by a value made of the flat number and the
                              ' building id joined by a semicolon.
                              Field(Of ComboBox)(f, "cmbDaire").SelectedValue = $"1;{id}"
                              SetText(f, "txtTutar", "60")
                              ClickOn(f, "btnKaydet")
                              f.Close()
                          End Sub, Ok)
        Assert.Equal({"Yeni Tahsilat", "Tahsilat kaydedildi!"}, texts)
        ' The payment of 60 on flat 1 raises the collected sum to 40 + 60 = 100 but leaves the
        ' debt figure at 100.
        Assert.Equal({2D, 1D, 100D, 100D}, Boxes(dash))

        Db.Exec("UPDATE Daireler SET Borc = 250 WHERE DaireNo = 2")
        ' The debt changed directly in the table is expected on the dashboard once a menu screen
        ' has been opened and closed: two debtors, and 100 + 250 = 350.
        Drive(Sub() MenuButton(dash, "daireler").PerformClick(), CloseIt)
        Assert.Equal({2D, 2D, 100D, 350D}, Boxes(dash))
        ' Flat 2's debt of 250 is above flat 1's 100, so the debtor grid is expected to list the
        ' largest debt first.
        Assert.Equal({"Temiz Hanım", "Borçlu Bey"}, OnUi(Function() Column(grid, "Malik")))
    End Sub

    <Fact>
    Public Sub Menu_buttons_open_every_screen_and_the_saved_theme_is_applied()
        Db.FreshBuilding("Menü Apt")
        Dim settings = CStr(Shared_("ModuleGenel", "SettingsFile"))
        ' The theme is written to the settings file before login, and the file is deleted in
        ' Finally so that later tests start without it.
        File.WriteAllLines(settings, {"THEME=Dark"})
        Dim dash As ValtaTra.FrmDashboard = Nothing
        Try
            dash = LoggedIn()
            Assert.Equal(Color.FromArgb(45, 45, 48).ToArgb(), OnUi(Function() dash.BackColor.ToArgb()))

            Dim opened As New List(Of String)
            For Each key In {"apartman", "daireler", "aidatlar", "tahsilat", "aidat_ekle", "tahsilat_yap", "gider_gir", "ayarlar"}
                Drive(Sub() MenuButton(dash, key).PerformClick(),
                      Sub(f)
                          opened.Add(f.GetType().Name)
                          ' The collections screen must be the form's default instance, and the
                          ' settings screen must hold the dashboard as its AnaForm.
                          If TypeOf f Is ValtaTra.FrmTahsilat Then Assert.Same(DefaultInstance(Of ValtaTra.FrmTahsilat)(), f)
                          If TypeOf f Is ValtaTra.FrmAyarlar Then Assert.Same(dash, DirectCast(f, ValtaTra.FrmAyarlar).AnaForm)
                          f.Close()
                      End Sub)
            Next
            Assert.Equal({"FrmApartman", "FrmDaireler", "FrmAidat", "FrmTahsilat", "FrmAidatEkle", "FrmTahsilatEkle", "FrmGiderGir", "FrmAyarlar"}, opened)
        Finally
            File.Delete(settings)
            Quit(dash)
        End Try
    End Sub

End Class
