''' <summary>
''' Drives the building list screen against the shared "Server" collection. One test adds, edits and
''' deletes a building through the list's buttons. The other checks that a blank name is refused and
''' that a building with a flat is kept. After each Drive call, the returned texts are compared in
''' order, and the result is checked both in the grid and with a query on the Apartman table.
''' </summary>
<Collection("Server")>
Public Class BuildingTests

    <Fact>
    Public Sub Buildings_are_added_edited_and_deleted_from_the_list()
        Db.FreshBuilding("Eski Apt")
        OnScreen(Of ValtaTra.FrmApartman)("apartman",
            Sub(list)
                Dim grid = Field(Of DataGridView)(list, "dgvApartman")
                Dim texts = Drive(Sub() ClickOn(list, "btnEkle"),
                                  Sub(f)
                                      ' The name is typed with spaces around it, and the query
                                      ' below looks for 'Yeni Apt' with a null SiteID, so the save
                                      ' is expected to trim the name and leave SiteID null.
                                      SetText(f, "txtAd", "  Yeni Apt ")
                                      SetText(f, "txtAdres", "Cadde 1")
                                      ClickOn(f, "btnKaydet")
                                  End Sub, Ok)
                Assert.Equal({"Yeni Apartman Ekle", "Apartman kaydedildi!"}, texts)
                Assert.Equal("Cadde 1", Db.Scalar("SELECT Adres FROM Apartman WHERE ApartmanAdi = 'Yeni Apt' AND SiteID IS NULL"))
                Assert.Equal({"Eski Apt", "Yeni Apt"}, OnUi(Function() Column(grid, "ApartmanAdi")))

                texts = Drive(Sub()
                                  SelectRow(grid, "ApartmanAdi", "Yeni Apt")
                                  ClickOn(list, "btnDuzenle")
                              End Sub,
                              Sub(f)
                                  Assert.Equal("Yeni Apt", Field(Of TextBox)(f, "txtAd").Text)
                                  SetText(f, "txtAd", "Ana Apt")
                                  ClickOn(f, "btnKaydet")
                              End Sub, Ok)
                Assert.Equal("Apartman güncellendi!", texts(1))
                ' After the rename, Ana Apt comes before Eski Apt, so the grid is expected in name
                ' order rather than in the order the rows were added.
                Assert.Equal({"Ana Apt", "Eski Apt"}, OnUi(Function() Column(grid, "ApartmanAdi")))

                texts = Drive(Sub()
                                  SelectRow(grid, "ApartmanAdi", "Ana Apt")
                                  ClickOn(list, "btnSil")
                              End Sub, Yes, Ok)
                Assert.Equal({"Bu apartmanı silmek istiyor musunuz?", "Apartman silindi."}, texts)
                Assert.Equal({"Eski Apt"}, OnUi(Function() Column(grid, "ApartmanAdi")))
                Assert.Equal(0, Db.Scalar("SELECT COUNT(*) FROM Apartman WHERE ApartmanAdi = 'Ana Apt'"))
            End Sub)
    End Sub

    <Fact>
    Public Sub A_building_needs_a_name_and_is_kept_while_flats_use_it()
        Dim id = Db.FreshBuilding("Dolu Apt")
        Db.AddFlat(id, 1, "Malik")
        OnScreen(Of ValtaTra.FrmApartman)("apartman",
            Sub(list)
                Dim texts = Drive(Sub() ClickOn(list, "btnEkle"),
                                  Sub(f)
                                      ' A name of only spaces must count as empty, and the test
                                      ' closes the form itself after the refused save.
                                      SetText(f, "txtAd", "  ")
                                      ClickOn(f, "btnKaydet")
                                      f.Close()
                                  End Sub, Ok)
                Assert.Equal("Apartman adı zorunludur!", texts(1))
                texts = Drive(Sub()
                                  SelectRow(Field(Of DataGridView)(list, "dgvApartman"), "ApartmanAdi", "Dolu Apt")
                                  ClickOn(list, "btnSil")
                              End Sub, Yes, Ok)
                Assert.Equal("Bu apartmanda kayıtlı daireler var!", texts(1))
                ' The refused add and the refused delete must both leave the seeded building as
                ' the only row.
                Assert.Equal(1, Db.Scalar("SELECT COUNT(*) FROM Apartman"))
            End Sub)
    End Sub

End Class
