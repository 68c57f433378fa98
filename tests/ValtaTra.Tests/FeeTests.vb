''' <summary>
''' Tests the fee (Aidat) list and its add/edit dialog. The Add helper builds one answer that fills
''' the dialog and saves it; Drive hands that answer to the dialog opened by btnEkle and Ok to the
''' message that follows. In the texts Drive returns, the first entry is the dialog title and the
''' second is the message. Dates reads the stored fee dates in ascending order, so each step can be
''' checked against the exact instalment schedule.
''' </summary>
<Collection("Server")>
Public Class FeeTests

    ''' <summary>
    ''' Opens its own connection and returns every Aidatlar date in ascending order.
    ''' </summary>
    Private Shared Function Dates() As List(Of Date)
        Using con As New SqlConnection(Db.ConnectionString)
            con.Open()
            Dim dt As New DataTable()
            dt.Load(New SqlCommand("SELECT Tarih FROM Aidatlar ORDER BY Tarih", con).ExecuteReader())
            Return dt.Rows.Cast(Of DataRow)().Select(Function(r) CDate(r(0))).ToList()
        End Using
    End Function

    ''' <summary>
    ''' flatKey is the combo's value in the form "DaireNo;ApartmanID", for example "4;12" for flat 4
    ''' in building 12.
    ''' </summary>
    Private Shared Function Add(flatKey As String, amount As String, count As Integer, period As Integer, start As Date) As Action(Of Form)
        Return Sub(f)
                   Field(Of ComboBox)(f, "cmbDaire").SelectedValue = flatKey
                   SetText(f, "txtTutar", amount)
                   Field(Of NumericUpDown)(f, "nudTaksit").Value = count
                   ' The dates checked below show the meaning of the index: 1 spaces instalments
                   ' one week apart (5, 12 and 19 January), and 0 spaces them one month apart,
                   ' with 31 January followed by 28 February.
                   Field(Of ComboBox)(f, "cmbPeriyot").SelectedIndex = period
                   Field(Of DateTimePicker)(f, "dtpTarih").Value = start
                   ClickOn(f, "btnKaydet")
               End Sub
    End Function

    <Fact>
    Public Sub Fees_are_added_in_instalments_edited_and_deleted_from_the_dialog_and_the_list()
        Dim a = Db.FreshBuilding("Aidat Apt")
        Db.AddFlat(a, 4, "Aidatçı")
        OnScreen(Of ValtaTra.FrmAidat)("aidatlar",
            Sub(list)
                Dim grid = Field(Of DataGridView)(list, "dgvAidatlar")
                ' "500,25" uses a decimal comma and is stored as 500.25 on each of the three
                ' instalments.
                Dim texts = Drive(Sub() ClickOn(list, "btnEkle"), Add($"4;{a}", "500,25", 3, 1, New Date(2026, 1, 5)), Ok)
                Assert.Equal("Aidat başarıyla eklendi.", texts(1))
                Drive(Sub() ClickOn(list, "btnEkle"), Add($"4;{a}", "100", 2, 0, New Date(2026, 1, 31)), Ok)
                ' The first add gives three weekly dates from 5 January; the second gives two
                ' monthly dates from 31 January, the later one clamped to the end of February.
                Assert.Equal({New Date(2026, 1, 5), New Date(2026, 1, 12), New Date(2026, 1, 19), New Date(2026, 1, 31), New Date(2026, 2, 28)}, Dates())
                Assert.Equal(3, Db.Scalar("SELECT COUNT(*) FROM Aidatlar WHERE Tutar = 500.25"))
                Assert.Equal(5, OnUi(Function() grid.Rows.Count))

                ' the newest one, first in the list
                texts = Drive(Sub()
                                  SelectRow(grid, "Tarih", New Date(2026, 2, 28))
                                  ClickOn(list, "btnDuzenle")
                              End Sub,
                              Sub(f)
                                  SetText(f, "txtTutar", "600")
                                  ClickOn(f, "btnGuncelle")
                              End Sub, Ok)
                Assert.Equal("Aidat güncellendi.", texts(1))
                ' Ordering by Tarih descending puts the 28 February fee first, so this reads the
                ' edited row.
                Assert.Equal(600D, CDec(Db.Scalar("SELECT Tutar FROM Aidatlar ORDER BY Tarih DESC")))

                texts = Drive(Sub()
                                  SelectRow(grid, "Tarih", New Date(2026, 2, 28))
                                  ClickOn(list, "btnDuzenle")
                              End Sub, Sub(f) ClickOn(f, "btnSil"), Yes, Ok)
                Assert.Equal({"Aidat Düzenle", "Bu aidatı silmek istiyor musunuz?", "Aidat silindi."}, texts)
                texts = Drive(Sub()
                                  SelectRow(grid, "Tarih", New Date(2026, 1, 5))
                                  ' Deleting from the list needs only the Yes confirmation; no
                                  ' message after it is answered.
                                  ClickOn(list, "btnSil")
                              End Sub, Yes)
                Assert.Equal({New Date(2026, 1, 12), New Date(2026, 1, 19), New Date(2026, 1, 31)}, Dates())
                Assert.Equal(3, OnUi(Function() grid.Rows.Count))

                texts = Drive(Sub() ClickOn(list, "btnEkle"),
                              Sub(f)
                                  ' The helper clicks save inside the dialog; its "invalid amount"
                                  ' message is answered by the Ok, and the dialog is then closed
                                  ' without saving.
                                  Add($"4;{a}", "beş yüz", 1, 0, Date.Today)(f)
                                  f.Close()
                              End Sub, Ok)
                Assert.Equal("Geçerli bir tutar girin!", texts(1))
                Assert.Equal(3, Db.Scalar("SELECT COUNT(*) FROM Aidatlar"))
            End Sub)
    End Sub

End Class
