Imports System.Data.SqlClient

''' <summary>
''' Dialog for adding a building. Its controls are built and the site list is read from the database
''' in the constructor, so creating the form already queries the database.
''' </summary>
Public Class FrmApartmanEkle
    Inherits Form

#Region "Constructor"
    Public Sub New()

        ' Form ayarları
        Text = "Yeni Apartman Ekle"
        Size = New Size(400, 250)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.WhiteSmoke

        ' --- UI Elemanları ---

        txtAd = New TextBox() With {.Location = New Point(130, 20), .Size = New Size(200, 25)}
        txtAdres = New TextBox() With {.Location = New Point(130, 60), .Size = New Size(200, 25)}
        cmbSite = New ComboBox() With {.Location = New Point(130, 100), .Size = New Size(200, 25), .DropDownStyle = ComboBoxStyle.DropDownList}
        btnKaydet = New Button() With {.Text = "Kaydet", .Location = New Point(130, 150), .Size = New Size(100, 30)}

        ' --- Ekleme ---
        Controls.Add(New Label() With {.Text = "Apartman Adı:", .Location = New Point(20, 20)})
        Controls.Add(New Label() With {.Text = "Adres:", .Location = New Point(20, 60)})
        Controls.Add(New Label() With {.Text = "Site (Opsiyonel):", .Location = New Point(20, 100)})

        Controls.Add(txtAd)
        Controls.Add(txtAdres)
        Controls.Add(cmbSite)
        Controls.Add(btnKaydet)

        ' --- Event Handlers ---
        AddHandler btnKaydet.Click, AddressOf btnKaydet_Click

        ' --- Site ComboBox'ı doldur ---
        LoadSiteler()
    End Sub
#End Region

#Region "LoadSiteler"
    Private Sub LoadSiteler()
        Using con As New SqlConnection(conStr)
            Using da As New SqlDataAdapter("SELECT SiteID, SiteAdi FROM Site ORDER BY SiteAdi", con)
                Dim dt As New DataTable()
                da.Fill(dt)

                ' Placeholder ekle
                Dim bosRow As DataRow = dt.NewRow()
                ' A first row with a DBNull SiteID lets the user save a building with no site, and
                ' it is selected by default.
                bosRow("SiteID") = DBNull.Value
                bosRow("SiteAdi") = "-- Bağımsız Apartman --"
                dt.Rows.InsertAt(bosRow, 0)

                cmbSite.DataSource = dt
                cmbSite.DisplayMember = "SiteAdi"
                cmbSite.ValueMember = "SiteID"
                cmbSite.SelectedIndex = 0
            End Using
        End Using
    End Sub

#End Region


#Region "Event Handlers"
    Private Sub btnKaydet_Click(sender As Object, e As EventArgs)
        ' An empty or whitespace-only name stops the save; the address may be left blank and is
        ' then stored as an empty string.
        If String.IsNullOrWhiteSpace(txtAd.Text) Then
            MessageBox.Show("Apartman adı zorunludur!")
            Return
        End If

        Using con As New SqlConnection(conStr)
            con.Open()
            ' Name and address are trimmed before the insert, e.g. "  Blok A " is stored as "Blok
            ' A".
            Dim cmd As New SqlCommand("INSERT INTO Apartman(ApartmanAdi, Adres, SiteID) VALUES(@ad, @adres, @siteID)", con)
            cmd.Parameters.AddWithValue("@ad", txtAd.Text.Trim())
            cmd.Parameters.AddWithValue("@adres", txtAdres.Text.Trim())
            ' The standalone row's SiteID is DBNull, so the new row gets a null SiteID; any other
            ' choice stores the selected SiteID.
            cmd.Parameters.AddWithValue("@siteID", If(cmbSite.SelectedValue, DBNull.Value))
            cmd.ExecuteNonQuery()
        End Using

        MessageBox.Show("Apartman kaydedildi!")
        ' OK makes FrmApartman reload its grid; closing the dialog any other way returns a result
        ' other than OK, so no reload happens.
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

#End Region

End Class
