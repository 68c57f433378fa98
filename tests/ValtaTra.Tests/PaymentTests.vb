''' <summary>
''' Tests the payment (Tahsilat) list and its dialog: adding a payment while the list stays open,
''' editing it, deleting it, and the dialog's amount checks. emptyRows holds the grid's row count
''' before any payment, so each later count can be compared with that baseline instead of a fixed
''' number.
''' </summary>
<Collection("Server")>
Public Class PaymentTests

    <Fact>
    Public Sub Payments_are_added_with_the_open_list_refreshing_then_edited_and_deleted()
        Dim a = Db.FreshBuilding("Tahsilat Apt")
        Db.AddFlat(a, 8, "Öder")
        ' the dashboard opens the list's default instance, which the add dialog refreshes
        OnScreen(Of ValtaTra.FrmTahsilat)("tahsilat",
            Sub(list)
                ' The list the dashboard opened must be the My.Forms default instance, the one the
                ' add dialog refreshes.
                Assert.Same(OnUi(Function() DefaultInstance(Of ValtaTra.FrmTahsilat)()), list)
                Dim grid = Field(Of DataGridView)(list, "dgvTahsilatlar")
                Dim emptyRows = OnUi(Function() grid.Rows.Count)   ' the grid keeps a row for new entries
                ' Stays -1 unless the count is read inside the dialog.
                Dim rowsWhileAdding = -1
                Dim texts = Drive(Sub() ClickOn(list, "btnEkle"),
                                  Sub(f)
                                      Field(Of ComboBox)(f, "cmbDaire").SelectedValue = $"8;{a}"
                                      SetText(f, "txtTutar", "250,75")
                                      ClickOn(f, "btnKaydet")
                                      ' Read while the dialog is still open, this shows the list
                                      ' was refreshed by the save itself, before the dialog
                                      ' closed.
                                      rowsWhileAdding = grid.Rows.Count
                                      f.Close()
                                  End Sub, Ok)
                ' The dialog's title comes first, then the success message answered by Ok.
                Assert.Equal({"Yeni Tahsilat", "Tahsilat kaydedildi!"}, texts)
                Assert.Equal(emptyRows + 1, rowsWhileAdding)
                Assert.Equal(250.75D, CDec(Db.Scalar("SELECT Tutar FROM Tahsilatlar WHERE DaireNo = 8 AND ApartmanID = @p0", a)))

                texts = Drive(Sub()
                                  SelectRow(grid, "DaireNo", 8)
                                  ClickOn(list, "btnDuzenle")
                              End Sub,
                              Sub(f)
                                  SetText(f, "txtTutar", "300")
                                  ClickOn(f, "btnGuncelle")
                              End Sub, Ok)
                Assert.Equal("Tahsilat güncellendi!", texts(1))
                ' Only one payment exists, so the query needs no filter.
                Assert.Equal(300D, CDec(Db.Scalar("SELECT Tutar FROM Tahsilatlar")))

                texts = Drive(Sub()
                                  SelectRow(grid, "DaireNo", 8)
                                  ' Only the Yes confirmation is answered; the test expects no
                                  ' message after it.
                                  ClickOn(list, "btnSil")
                              End Sub, Yes)
                Assert.Equal(0, Db.Scalar("SELECT COUNT(*) FROM Tahsilatlar"))
                ' After the deletion the grid is back to its baseline count.
                Assert.Equal(emptyRows, OnUi(Function() grid.Rows.Count))

                texts = Drive(Sub() ClickOn(list, "btnEkle"),
                              Sub(f)
                                  ' An empty amount, then a non-numeric one, each gives its own
                                  ' message and saves nothing.
                                  ClickOn(f, "btnKaydet")
                                  SetText(f, "txtTutar", "iki yüz")
                                  ClickOn(f, "btnKaydet")
                                  f.Close()
                              End Sub, Ok, Ok)
                Assert.Equal({"Yeni Tahsilat", "Tutar boş olamaz!", "Tutar geçerli bir sayı olmalıdır!"}, texts)
                Assert.Equal(0, Db.Scalar("SELECT COUNT(*) FROM Tahsilatlar"))
            End Sub)
    End Sub

End Class
