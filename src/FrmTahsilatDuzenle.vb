Imports System.Data.SqlClient

Partial Public Class FrmTahsilatDuzenle
    Inherits Form

    ''' <summary>
    ''' Set once by the constructor and used as the only key for loading, updating and deleting; the
    ''' apartment shown in the combo box can change, but this ID never does.
    ''' </summary>
    Private secilenTahsilatID As Integer

    Public Sub New(tahsilatID As Integer)
        Me.secilenTahsilatID = tahsilatID
        Me.Text = "Tahsilat Düzenle"
        Me.Size = New Size(500, 250)
        Me.StartPosition = FormStartPosition.CenterParent

        InitializeControls()
        LoadDaireler()
        ' LoadDaireler has to run first, because LoadTahsilat selects the apartment through
        ' SelectedValue, which only matches once the combo box is bound to its list.
        LoadTahsilat()
    End Sub

    Private Sub InitializeControls()
        ' Label + ComboBox Daire
        lblDaire = New Label() With {.Text = "Daire", .Location = New Point(20, 20), .Size = New Size(100, 25)}
        ' DropDownList prevents typing, so a selected value is always one of the keys built in
        ' LoadDaireler.
        cmbDaire = New ComboBox() With {
            .Location = New Point(130, 20),
            .Size = New Size(300, 25),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }

        ' Label + TextBox Tutar
        lblTutar = New Label() With {.Text = "Tahsilat Tutarı", .Location = New Point(20, 60), .Size = New Size(100, 25)}
        txtTutar = New TextBox() With {.Location = New Point(130, 60), .Size = New Size(300, 25)}

        ' Label + DateTimePicker Tarih
        lblTarih = New Label() With {.Text = "Tarih", .Location = New Point(20, 100), .Size = New Size(100, 25)}
        ' Short format only changes the display; the stored time of day is loaded into Value and
        ' written back unchanged unless the date is edited.
        dtpTarih = New DateTimePicker() With {.Location = New Point(130, 100), .Size = New Size(300, 25), .Format = DateTimePickerFormat.Short}

        ' Buttons
        btnGuncelle = New Button() With {
            .Text = "Güncelle",
            .Location = New Point(130, 140),
            .Size = New Size(100, 35),
            .BackColor = Color.Orange,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }

        btnSil = New Button() With {
            .Text = "Sil",
            .Location = New Point(250, 140),
            .Size = New Size(100, 35),
            .BackColor = Color.Red,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }

        ' Controls
        Me.Controls.Add(lblDaire)
        Me.Controls.Add(cmbDaire)
        Me.Controls.Add(lblTutar)
        Me.Controls.Add(txtTutar)
        Me.Controls.Add(lblTarih)
        Me.Controls.Add(dtpTarih)
        Me.Controls.Add(btnGuncelle)
        Me.Controls.Add(btnSil)

        ' Eventler
        AddHandler btnGuncelle.Click, AddressOf btnGuncelle_Click
        AddHandler btnSil.Click, AddressOf btnSil_Click
    End Sub

    ' Daireleri doldur CmbBox'tan
    Private Sub LoadDaireler()
        Using conn As New SqlConnection(conStr)
            conn.Open()
            Dim cmd As New SqlCommand("SELECT DaireNo, ApartmanID, Malik FROM Daireler", conn)
            Dim dt As New DataTable()
            dt.Load(cmd.ExecuteReader())

            ' Keys use the same "DaireNo;ApartmanID" form as the add screen, which LoadTahsilat
            ' rebuilds to select the saved apartment and btnGuncelle_Click splits back apart.
            dt.Columns.Add("KeyValue", GetType(String), "DaireNo + ';' + ApartmanID")
            dt.Columns.Add("DisplayText", GetType(String), "DaireNo + ' - ' + Malik")

            cmbDaire.DataSource = dt
            cmbDaire.DisplayMember = "DisplayText"
            cmbDaire.ValueMember = "KeyValue"
        End Using
    End Sub

    ' Seçilen tahsilat bilgilerini yaz
    Private Sub LoadTahsilat()
        Using conn As New SqlConnection(conStr)
            conn.Open()
            Dim cmd As New SqlCommand("SELECT ID, DaireNo, ApartmanID, Tarih, Tutar FROM Tahsilatlar WHERE ID=@id", conn)
            cmd.Parameters.AddWithValue("@id", secilenTahsilatID)
            Dim dt As New DataTable()
            dt.Load(cmd.ExecuteReader())
            ' If the record no longer exists, the amount stays empty and the date picker keeps its
            ' current value.
            If dt.Rows.Count = 0 Then Exit Sub

            Dim r = dt.Rows(0)
            ' The key is rebuilt from the stored row: DaireNo 5 and ApartmanID 2 give "5;2",
            ' matching the KeyValue column so that apartment becomes selected.
            cmbDaire.SelectedValue = r("DaireNo").ToString() & ";" & r("ApartmanID").ToString()
            ' The amount is formatted with the current culture: under Turkish settings 1250.50
            ' becomes "1250,50", which the comma-to-dot replacement in btnGuncelle_Click reads
            ' back as 1250.50.
            txtTutar.Text = r("Tutar").ToString()
            dtpTarih.Value = Convert.ToDateTime(r("Tarih"))
        End Using
    End Sub
    ' Düzenlenen tahsilatı veritabanına güncelle
    Private Sub btnGuncelle_Click(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtTutar.Text) Then
            MessageBox.Show("Tutar boş olamaz!", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim tutar As Decimal
        ' Same parsing rule as the add screen: commas are read as decimal points under the
        ' invariant culture.
        If Not Decimal.TryParse(txtTutar.Text.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, tutar) Then
            MessageBox.Show("Tutar geçerli bir sayı olmalıdır!", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Dim parts = cmbDaire.SelectedValue.ToString().Split(";"c)
        Dim daireNo = Convert.ToInt32(parts(0))
        Dim apartmanID = Convert.ToInt32(parts(1))

        Using conn As New SqlConnection(conStr)
            conn.Open()
            ' All four editable columns are overwritten, even ones the user left unchanged, and
            ' the row is located only by secilenTahsilatID.
            Dim cmd As New SqlCommand("UPDATE Tahsilatlar SET DaireNo=@daire, ApartmanID=@apartman, Tarih=@tarih, Tutar=@tutar WHERE ID=@id", conn)
            cmd.Parameters.AddWithValue("@daire", daireNo)
            cmd.Parameters.AddWithValue("@apartman", apartmanID)
            cmd.Parameters.AddWithValue("@tarih", dtpTarih.Value)
            cmd.Parameters.AddWithValue("@tutar", tutar)
            cmd.Parameters.AddWithValue("@id", secilenTahsilatID)
            cmd.ExecuteNonQuery()
        End Using

        MessageBox.Show("Tahsilat güncellendi!", "Başarılı", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Closing returns control to FrmTahsilat.btnDuzenle_Click, which then reloads the list.
        Me.Close()
    End Sub

    ' Tahsilatı sil
    Private Sub btnSil_Click(sender As Object, e As EventArgs)
        ' Only No aborts; Yes deletes the record this form was opened for.
        If MessageBox.Show("Seçilen tahsilatı silmek istediğinize emin misiniz?", "Onay", MessageBoxButtons.YesNo) = DialogResult.No Then Exit Sub

        Using conn As New SqlConnection(conStr)
            conn.Open()
            ' The row to delete comes from secilenTahsilatID, not from the apartment currently
            ' chosen in the combo box.
            Dim cmd As New SqlCommand("DELETE FROM Tahsilatlar WHERE ID=@id", conn)
            cmd.Parameters.AddWithValue("@id", secilenTahsilatID)
            cmd.ExecuteNonQuery()
        End Using

        MessageBox.Show("Tahsilat silindi!")
        ' Closing here also lets the list form reload, so the deleted row disappears from the
        ' grid.
        Me.Close()
    End Sub
End Class
