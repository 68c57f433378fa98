Imports System.Data.SqlClient

''' <summary>
''' Edit dialog for one building: it fills its fields from the database at construction and writes
''' them back with an UPDATE, setting DialogResult so the caller knows whether to reload.
''' </summary>
Public Class FrmApartmanDuzenle
    Inherits Form

    ''' <summary>
    ''' Key of the building being edited; the constructor sets it, and both the SELECT and the
    ''' UPDATE use it.
    ''' </summary>
    Private apartmanID As Integer

    Public Sub New(secilenID As Integer)
        apartmanID = secilenID
        Text = $"Apartman Düzenle - ID: {apartmanID}"
        Size = New Size(400, 300)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.WhiteSmoke
        FormBorderStyle = FormBorderStyle.FixedDialog

        ' Sites must be loaded before LoadData, because LoadData picks the building's site through
        ' SelectedValue, which can only match an item already in the list.
        InitializeControls()
        LoadSiteler()
        LoadData()
    End Sub

    Private Sub InitializeControls()
        ' Etiketler
        Controls.Add(New Label() With {.Text = "Ad:", .Location = New Point(20, 20), .Size = New Size(100, 25)})
        Controls.Add(New Label() With {.Text = "Adres:", .Location = New Point(20, 60), .Size = New Size(100, 25)})
        Controls.Add(New Label() With {.Text = "Site (Opsiyonel):", .Location = New Point(20, 100), .Size = New Size(100, 25)})

        ' Ad, Adres, Site
        txtAd = New TextBox() With {.Location = New Point(130, 20), .Size = New Size(200, 25)}
        txtAdres = New TextBox() With {.Location = New Point(130, 60), .Size = New Size(200, 25)}
        cmbSite = New ComboBox() With {.Location = New Point(130, 100), .Size = New Size(200, 25), .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.AddRange(New Control() {txtAd, txtAdres, cmbSite})

        ' Kaydet butonu
        btnKaydet = New Button() With {.Text = "Kaydet", .Location = New Point(50, 180), .Size = New Size(100, 30), .BackColor = Color.SteelBlue, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnIptal = New Button() With {.Text = "İptal", .Location = New Point(200, 180), .Size = New Size(100, 30), .BackColor = Color.Gray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}

        AddHandler btnKaydet.Click, AddressOf btnKaydet_Click
        ' Cancel sets DialogResult.Cancel so the caller skips reloading its grid.
        AddHandler btnIptal.Click, Sub(sender As Object, e As EventArgs)
                                       DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub

        Controls.AddRange(New Control() {btnKaydet, btnIptal})
    End Sub

    Private Sub LoadSiteler()
        Using con As New SqlConnection(conStr)
            Using da As New SqlDataAdapter("SELECT SiteID, SiteAdi FROM Site ORDER BY SiteAdi", con)
                Dim dt As New DataTable()
                da.Fill(dt)

                ' A first row with a DBNull SiteID stands for a building outside any site; it sits
                ' at index 0, so it is the default choice and the row LoadData selects when SiteID
                ' is null.
                Dim bosRow As DataRow = dt.NewRow()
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

    Private Sub LoadData()
        Using con As New SqlConnection(conStr)
            con.Open()
            Dim cmd As New SqlCommand("SELECT ApartmanAdi, Adres, SiteID FROM Apartman WHERE ApartmanID=@ID", con)
            cmd.Parameters.AddWithValue("@ID", apartmanID)

            Using dr As SqlDataReader = cmd.ExecuteReader()
                ' If no row matches the ID, the text boxes stay empty and the site choice stays on
                ' the standalone row.
                If dr.Read() Then
                    txtAd.Text = dr("ApartmanAdi").ToString()
                    txtAdres.Text = dr("Adres").ToString()

                    ' A null SiteID maps to the standalone row, and any other value selects the
                    ' matching site item.
                    If dr("SiteID") Is DBNull.Value Then
                        cmbSite.SelectedIndex = 0
                    Else
                        cmbSite.SelectedValue = dr("SiteID")
                    End If
                End If
            End Using
        End Using
    End Sub

    Private Sub btnKaydet_Click(sender As Object, e As EventArgs)
        Using con As New SqlConnection(conStr)
            con.Open()
            ' Name and address are saved trimmed, and the WHERE on ApartmanID limits the change to
            ' this one building.
            Dim cmd As New SqlCommand("UPDATE Apartman SET ApartmanAdi=@Ad, Adres=@Adres, SiteID=@SiteID WHERE ApartmanID=@ID", con)
            cmd.Parameters.AddWithValue("@Ad", txtAd.Text.Trim())
            cmd.Parameters.AddWithValue("@Adres", txtAdres.Text.Trim())
            ' The standalone row's SiteID is DBNull, so choosing that row clears SiteID in the table.
            cmd.Parameters.AddWithValue("@SiteID", If(cmbSite.SelectedValue, DBNull.Value))
            cmd.Parameters.AddWithValue("@ID", apartmanID)
            cmd.ExecuteNonQuery()
        End Using

        MessageBox.Show("Apartman güncellendi!", "Başarılı", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' OK tells FrmApartman to reload its grid.
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
