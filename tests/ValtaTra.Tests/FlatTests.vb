''' <summary>
''' Tests the flats list, which filters by the building chosen in cmbApartman, together with its
''' add/edit dialog. Each test builds its data directly with Db, then drives the list and the dialog
''' through Drive. The grid is read through Column and the rows through Db.Scalar. The second test
''' clicks save repeatedly so that the dialog's checks appear one by one, in the order the form
''' applies them.
''' </summary>
<Collection("Server")>
Public Class FlatTests

    <Fact>
    Public Sub Flats_are_filtered_by_building_added_edited_and_deleted_keeping_the_filter()
        Dim a = Db.FreshBuilding("A Blok")
        ' A second building, B Blok, holds flat 7, so the filter can be seen hiding flats of other
        ' buildings.
        Db.Exec("INSERT INTO Apartman (ApartmanAdi) VALUES ('B Blok')")
        Db.AddFlat(CInt(Db.Scalar("SELECT ApartmanID FROM Apartman WHERE ApartmanAdi = 'B Blok'")), 7, "Başka Malik")
        OnScreen(Of ValtaTra.FrmDaireler)("daireler",
            Sub(list)
                Dim grid = Field(Of DataGridView)(list, "dgvDaireler")
                ' Before a building is chosen, the grid's only row is B Blok's flat 7.
                Assert.Equal({"7"}, OnUi(Function() Column(grid, "DaireNo")))
                ' Choosing A Blok, which has no flats yet, must leave the grid empty.
                OnUi(Sub() Field(Of ComboBox)(list, "cmbApartman").SelectedValue = a)
                Assert.Empty(OnUi(Function() Column(grid, "DaireNo")))

                Dim texts = Drive(Sub() ClickOn(list, "btnEkle"),
                                  Sub(f)
                                      Field(Of ComboBox)(f, "cmbApartman").SelectedValue = a
                                      SetText(f, "txtDaireNo", "3")
                                      SetText(f, "txtMalik", "Ayşe")
                                      SetText(f, "txtKat", "1")
                                      ClickOn(f, "btnKaydet")
                                  End Sub, Ok)
                Assert.Equal("Daire başarıyla kaydedildi!", texts(1))
                ' After the save the grid shows only 3, not 7, so adding a flat keeps the A Blok
                ' filter.
                Assert.Equal({"3"}, OnUi(Function() Column(grid, "DaireNo")))

                Drive(Sub()
                          ' SelectRow compares values as strings, so the integer 3 matches the
                          ' cell holding 3.
                          SelectRow(grid, "DaireNo", 3)
                          ClickOn(list, "btnDuzenle")
                      End Sub,
                      Sub(f)
                          ' The edit dialog must open with the selected flat's saved owner.
                          Assert.Equal("Ayşe", Field(Of TextBox)(f, "txtMalik").Text)
                          SetText(f, "txtBorc", "150,5")
                          Field(Of DateTimePicker)(f, "dtpSonOdeme").Value = New Date(2026, 3, 15)
                          ' No answer is queued, so any modal that opens after this save is closed
                          ' and recorded as unexpected.
                          ClickOn(f, "btnKaydet")
                      End Sub)
                Assert.Equal(150.5D, CDec(Db.Scalar("SELECT Borc FROM Daireler WHERE DaireNo = 3 AND ApartmanID = @p0", a)))
                Assert.Equal(New Date(2026, 3, 15), CDate(Db.Scalar("SELECT SonOdeme FROM Daireler WHERE DaireNo = 3")))
                ' Each cell is parsed and rewritten with two decimals in the invariant culture, so
                ' the check does not depend on how the grid formats 150.5.
                Assert.Equal({"150.50"}, OnUi(Function() Column(grid, "Borc")).Select(Function(v) Decimal.Parse(v).ToString("0.00", Globalization.CultureInfo.InvariantCulture)))

                texts = Drive(Sub()
                                  SelectRow(grid, "DaireNo", 3)
                                  ClickOn(list, "btnSil")
                              End Sub, Yes)
                ' The only recorded text is the confirmation question, which names the flat
                ' number.
                Assert.Equal({"3 silinsin mi?"}, texts)
                Assert.Empty(OnUi(Function() Column(grid, "DaireNo")))
                ' Only B Blok's flat 7 remains.
                Assert.Equal(1, Db.Scalar("SELECT COUNT(*) FROM Daireler"))
            End Sub)
    End Sub

    <Fact>
    Public Sub A_flat_needs_building_number_owner_and_a_free_number_and_its_debt_must_be_a_number()
        Dim a = Db.FreshBuilding("C Blok")
        Db.AddFlat(a, 5, "Eski Malik")
        OnScreen(Of ValtaTra.FrmDaireler)("daireler",
            Sub(list)
                ' Each save fills in one more field, so the messages come in the order of the
                ' form's checks: building, number, owner, then the duplicate number 5 already used
                ' by this building.
                Dim texts = Drive(Sub() ClickOn(list, "btnEkle"),
                                  Sub(f)
                                      ClickOn(f, "btnKaydet")
                                      Field(Of ComboBox)(f, "cmbApartman").SelectedValue = a
                                      ClickOn(f, "btnKaydet")
                                      SetText(f, "txtDaireNo", "5")
                                      ClickOn(f, "btnKaydet")
                                      SetText(f, "txtMalik", "Yeni Malik")
                                      ClickOn(f, "btnKaydet")
                                      f.Close()
                                  End Sub, Ok, Ok, Ok, Ok)
                Assert.Equal({"Yeni Daire Ekle", "Lütfen bir apartman seçin!", "Daire No boş olamaz!", "Malik adı boş olamaz!",
                              "Bu apartmanda aynı daire numarası zaten kayıtlı!"}, texts)
                ' The refused duplicate did not overwrite the existing flat 5.
                Assert.Equal("Eski Malik", Db.Scalar("SELECT Malik FROM Daireler WHERE DaireNo = 5"))

                texts = Drive(Sub()
                                  SelectRow(Field(Of DataGridView)(list, "dgvDaireler"), "DaireNo", 5)
                                  ClickOn(list, "btnDuzenle")
                              End Sub,
                              Sub(f)
                                  ' A non-numeric debt on an existing flat gives its own message;
                                  ' the dialog is then closed without saving.
                                  SetText(f, "txtBorc", "çok")
                                  ClickOn(f, "btnKaydet")
                                  f.Close()
                              End Sub, Ok)
                Assert.Equal("Borç alanına geçerli bir sayı giriniz!", texts(1))
            End Sub)
    End Sub

End Class
