' Collects a new row for Daireler under an apartment chosen from the Apartman table, which is
' bound to the combo when the form loads rather than in the constructor. btnKaydet_Click checks in
' order that an apartment is chosen, that DaireNo and Malik are not empty after trimming, and that
' no row has the same ApartmanID and DaireNo. At the first failure it warns, focuses the relevant
' control and stops. The duplicate check and the INSERT share one connection, and success closes
' the form with DialogResult.OK.
Imports System.Data.SqlClient


Partial Public Class FrmDaireEkle
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "Yeni Daire Ekle"
        Me.Size = New Size(400, 350)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        InitializeControls()
    End Sub

    Private Sub InitializeControls()
        ' Apartman Combobox
        Dim lblApartman As New Label() With {.Text = "Apartman", .Location = New Point(20, 20), .Size = New Size(100, 25)}
        cmbApartman = New ComboBox() With {.Location = New Point(130, 20), .Size = New Size(200, 25), .DropDownStyle = ComboBoxStyle.DropDownList}
        Me.Controls.Add(lblApartman)
        Me.Controls.Add(cmbApartman)

        ' Daire No
        Dim lblDaireNo As New Label() With {.Text = "Daire No", .Location = New Point(20, 60), .Size = New Size(100, 25)}
        txtDaireNo = New TextBox() With {.Location = New Point(130, 60), .Size = New Size(200, 25)}
        Me.Controls.Add(lblDaireNo)
        Me.Controls.Add(txtDaireNo)

        ' Malik
        Dim lblMalik As New Label() With {.Text = "Malik", .Location = New Point(20, 100), .Size = New Size(100, 25)}
        txtMalik = New TextBox() With {.Location = New Point(130, 100), .Size = New Size(200, 25)}
        Me.Controls.Add(lblMalik)
        Me.Controls.Add(txtMalik)

        ' Kat
        Dim lblKat As New Label() With {.Text = "Kat", .Location = New Point(20, 140), .Size = New Size(100, 25)}
        txtKat = New TextBox() With {.Location = New Point(130, 140), .Size = New Size(200, 25)}
        Me.Controls.Add(lblKat)
        Me.Controls.Add(txtKat)

        ' Blok
        Dim lblBlok As New Label() With {.Text = "Blok", .Location = New Point(20, 180), .Size = New Size(100, 25)}
        txtBlok = New TextBox() With {.Location = New Point(130, 180), .Size = New Size(200, 25)}
        Me.Controls.Add(lblBlok)
        Me.Controls.Add(txtBlok)

        ' Butonlar
        btnKaydet = New Button() With {.Text = "Kaydet", .Location = New Point(50, 230), .Size = New Size(100, 30), .BackColor = Color.SteelBlue, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnIptal = New Button() With {.Text = "İptal", .Location = New Point(200, 230), .Size = New Size(100, 30), .BackColor = Color.Gray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}

        AddHandler btnKaydet.Click, AddressOf btnKaydet_Click
        AddHandler btnIptal.Click, Sub(sender, e)
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub

        Me.Controls.Add(btnKaydet)
        Me.Controls.Add(btnIptal)
    End Sub

    ' -------------------------------
    ' Apartmanları yükleme
    ' -------------------------------
    Protected Overrides Sub OnLoad(e As EventArgs)
        ' The base call comes first, then the apartment query runs when the form is loaded, not
        ' when it is constructed.
        MyBase.OnLoad(e)
        LoadApartmanlar()
    End Sub

    Private Sub LoadApartmanlar()
        Using con As New SqlConnection(ModuleGenel.conStr)
            con.Open()
            Dim cmd As New SqlCommand("SELECT ApartmanID, ApartmanAdi FROM Apartman ORDER BY ApartmanAdi", con)
            Dim dt As New DataTable()
            ' DataTable.Load copies the rows, so the combo keeps its data after the Using block
            ' closes the connection.
            dt.Load(cmd.ExecuteReader())
            cmbApartman.DataSource = dt
            cmbApartman.DisplayMember = "ApartmanAdi"
            cmbApartman.ValueMember = "ApartmanID"
            ' Binding a data source selects the first row. Resetting to -1 forces the user to
            ' choose, and btnKaydet_Click checks for that.
            cmbApartman.SelectedIndex = -1
        End Using
    End Sub

    ' -------------------------------
    ' Kaydet butonu
    ' -------------------------------
    Private Sub btnKaydet_Click(sender As Object, e As EventArgs)
        ' Both values are trimmed, so ' 5 ' is checked and stored as '5', and a field holding only
        ' spaces counts as empty.
        Dim daireNoVal As String = txtDaireNo.Text.Trim
        Dim malikVal As String = txtMalik.Text.Trim

        ' -------------------------------
        ' 1. Apartman seçimi kontrolü
        ' -------------------------------
        If cmbApartman.SelectedIndex = -1 Then
            MessageBox.Show("Lütfen bir apartman seçin!", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cmbApartman.Focus()
            Exit Sub
        End If

        ' -------------------------------
        ' 2. Daire No kontrolü
        ' -------------------------------
        If String.IsNullOrEmpty(daireNoVal) Then
            MessageBox.Show("Daire No boş olamaz!", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDaireNo.Focus()
            Exit Sub
        End If

        ' -------------------------------
        ' 3. Malik kontrolü
        ' -------------------------------
        If String.IsNullOrEmpty(malikVal) Then
            MessageBox.Show("Malik adı boş olamaz!", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMalik.Focus()
            Exit Sub
        End If

        ' -------------------------------
        ' 4. Aynı apartmanda aynı daire no kontrolü
        ' -------------------------------
        Using con As New SqlConnection(ModuleGenel.conStr)
            con.Open()
            ' Any count above zero stops the save. The same DaireNo may still exist under a
            ' different apartment.
            Using cmdCheck As New SqlCommand("SELECT COUNT(*) FROM Daireler WHERE ApartmanID = @ApartmanID AND DaireNo = @DaireNo", con)
                ' SelectedValue is the ApartmanID column because LoadApartmanlar set it as the
                ' ValueMember.
                cmdCheck.Parameters.AddWithValue("@ApartmanID", cmbApartman.SelectedValue)
                cmdCheck.Parameters.AddWithValue("@DaireNo", daireNoVal)
                Dim count As Integer = Convert.ToInt32(cmdCheck.ExecuteScalar())
                If count > 0 Then
                    MessageBox.Show("Bu apartmanda aynı daire numarası zaten kayıtlı!", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    txtDaireNo.Focus()
                    Exit Sub
                End If
            End Using

            ' -------------------------------
            ' 5. Kayıt ekleme
            ' -------------------------------
            Using cmd As New SqlCommand("INSERT INTO Daireler (ApartmanID, DaireNo, Malik, Kat, Blok) VALUES (@ApartmanID, @DaireNo, @Malik, @Kat, @Blok)", con)
                ' Borc and SonOdeme are not in the column list, so the new row gets the table's
                ' defaults for them; FrmDaireDuzenle can set them later.
                cmd.Parameters.AddWithValue("@ApartmanID", cmbApartman.SelectedValue)
                cmd.Parameters.AddWithValue("@DaireNo", daireNoVal)
                cmd.Parameters.AddWithValue("@Malik", malikVal)
                ' Blank or whitespace-only Kat and Blok are stored as NULL. CObj gives both
                ' branches of If the type Object, so DBNull.Value and a String can be mixed.
                cmd.Parameters.AddWithValue("@Kat", If(String.IsNullOrWhiteSpace(txtKat.Text), CObj(DBNull.Value), txtKat.Text.Trim))
                cmd.Parameters.AddWithValue("@Blok", If(String.IsNullOrWhiteSpace(txtBlok.Text), CObj(DBNull.Value), txtBlok.Text.Trim))
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' The message appears only after ExecuteNonQuery returns, and the caller can test for
        ' DialogResult.OK to know that a row was added.
        MessageBox.Show("Daire başarıyla kaydedildi!", "Başarılı", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
