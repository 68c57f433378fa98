Imports System.Data.SqlClient

Partial Public Class FrmTahsilatEkle
    Inherits Form

    Public Sub New()
        Me.Text = "Yeni Tahsilat"
        Me.Size = New Size(500, 250)
        Me.StartPosition = FormStartPosition.CenterParent

        InitializeControls()
        ' Apartments are loaded in the constructor, so the combo box already holds its items when
        ' ShowDialog displays the form.
        LoadDaireler()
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
        ' Short format only changes what is shown; Value still carries a time of day, and that
        ' full value is what gets stored in Tarih.
        dtpTarih = New DateTimePicker() With {.Location = New Point(130, 100), .Size = New Size(300, 25), .Format = DateTimePickerFormat.Short}

        ' Kaydet Butonu
        btnKaydet = New Button() With {
            .Text = "Kaydet",
            .Location = New Point(130, 140),
            .Size = New Size(100, 35),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }

        ' Controls Ekle
        Me.Controls.Add(lblDaire)
        Me.Controls.Add(cmbDaire)
        Me.Controls.Add(lblTutar)
        Me.Controls.Add(txtTutar)
        Me.Controls.Add(lblTarih)
        Me.Controls.Add(dtpTarih)
        Me.Controls.Add(btnKaydet)

        ' Eventler
        AddHandler btnKaydet.Click, AddressOf btnKaydet_Click
    End Sub

    ' ComboBox'a veritabanından daireleri yaz
    Private Sub LoadDaireler()
        Using conn As New SqlConnection(conStr)
            conn.Open()
            ' An apartment is identified by DaireNo together with ApartmanID, so both are fetched,
            ' plus Malik for the visible text.
            Dim cmd As New SqlCommand("SELECT DaireNo, ApartmanID, Malik FROM Daireler", conn)
            Dim dt As New DataTable()
            dt.Load(cmd.ExecuteReader())

            ' Key: "DaireNo;ApartmanID", Display: "DaireNo - Malik"
            dt.Columns.Add("KeyValue", GetType(String), "DaireNo + ';' + ApartmanID")
            ' Expression columns are computed per row: DaireNo 5 with ApartmanID 2 gives the key
            ' "5;2", which btnKaydet_Click later splits on ';'.
            dt.Columns.Add("DisplayText", GetType(String), "DaireNo + ' - ' + Malik")

            cmbDaire.DataSource = dt
            cmbDaire.DisplayMember = "DisplayText"
            cmbDaire.ValueMember = "KeyValue"
        End Using
    End Sub


    Private Sub btnKaydet_Click(sender As Object, e As EventArgs)
        ' Empty or whitespace-only amounts get their own warning before any parsing is tried.
        If String.IsNullOrWhiteSpace(txtTutar.Text) Then
            MessageBox.Show("Tutar boş olamaz!", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim tutar As Decimal
        ' Commas become dots and parsing uses the invariant culture, so "1250,50" and "1250.50"
        ' both give 1250.50 whatever the Windows regional settings are.
        If Not Decimal.TryParse(txtTutar.Text.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, tutar) Then
            MessageBox.Show("Tutar geçerli bir sayı olmalıdır!", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' ComboBox'dan Daire ve Apartman alınacak
        Dim parts = cmbDaire.SelectedValue.ToString().Split(";"c)
        ' With the key "5;2", parts(0) gives DaireNo 5 and parts(1) gives ApartmanID 2.
        Dim daireNo = Convert.ToInt32(parts(0))
        Dim apartmanID = Convert.ToInt32(parts(1))
        ' Veritabanına ekleme
        Using conn As New SqlConnection(conStr)
            conn.Open()
            ' ID is not supplied, so it has to come from the table itself; every value travels as
            ' a parameter.
            Dim cmd As New SqlCommand("INSERT INTO Tahsilatlar(DaireNo, ApartmanID, Tarih, Tutar) VALUES(@daire, @apartman, @tarih, @tutar)", conn)
            cmd.Parameters.AddWithValue("@daire", daireNo)
            cmd.Parameters.AddWithValue("@apartman", apartmanID)
            cmd.Parameters.AddWithValue("@tarih", dtpTarih.Value)
            cmd.Parameters.AddWithValue("@tutar", tutar)
            cmd.ExecuteNonQuery()
        End Using


        ' The form stays open after saving, so several payments can be entered in a row; the list
        ' reloads once this dialog is closed.
        MessageBox.Show("Tahsilat kaydedildi!", "Başarılı", MessageBoxButtons.OK, MessageBoxIcon.Information)

        FrmTahsilat.LoadTahsilatlar()  ' Liste güncellensin
    End Sub
End Class
