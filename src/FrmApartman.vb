Imports System.Data.SqlClient

''' <summary>
''' Lists buildings in a grid, opens the add and edit dialogs, and deletes the selected row; the
''' grid is reloaded after every change that succeeded.
''' </summary>
Public Class FrmApartman
    Inherits Form

    Public Sub New()
        Text = "Apartman Yönetimi"
        Size = New Size(650, 420)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.WhiteSmoke
        FormBorderStyle = FormBorderStyle.FixedDialog
        InitializeControls()
    End Sub

    Private Sub InitializeControls()
        ' DataGridView
        dgvApartman = New DataGridView() With {
            .Location = New Point(20, 20),
            .Size = New Size(600, 260),
            .Font = New Font("Segoe UI", 10),
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .AllowUserToAddRows = False
        }
        Controls.Add(dgvApartman)

        ' Ekle butonu
        btnEkle = New Button() With {
            .Text = "➕ Ekle",
            .Location = New Point(20, 300),
            .Size = New Size(100, 32),
            .BackColor = Color.SteelBlue,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnEkle.Click, AddressOf btnEkle_Click
        Controls.Add(btnEkle)

        ' Düzenle butonu
        btnDuzenle = New Button() With {
            .Text = "✏️ Düzenle",
            .Location = New Point(140, 300),
            .Size = New Size(100, 32),
            .BackColor = Color.Orange,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnDuzenle.Click, AddressOf btnDuzenle_Click
        Controls.Add(btnDuzenle)

        ' Sil butonu
        btnSil = New Button() With {
            .Text = "🗑️ Sil",
            .Location = New Point(260, 300),
            .Size = New Size(100, 32),
            .BackColor = Color.Red,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnSil.Click, AddressOf btnSil_Click
        Controls.Add(btnSil)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        LoadApartman()
    End Sub

    ''' <summary>
    ''' Rebinds the grid to a fresh DataTable on each call; Fill opens and closes the connection on
    ''' its own.
    ''' </summary>
    Private Sub LoadApartman()
        Dim query As String = "SELECT ApartmanID, ApartmanAdi, Adres FROM Apartman ORDER BY ApartmanAdi"
        Using con As New SqlConnection(conStr)
            Using da As New SqlDataAdapter(query, con)
                Dim dt As New DataTable()
                da.Fill(dt)
                dgvApartman.DataSource = dt
            End Using
        End Using
        ' The columns exist only after binding; ApartmanID is hidden but stays in each row so edit
        ' and delete can read it from Cells.
        dgvApartman.Columns("ApartmanID").Visible = False
    End Sub

    Private Sub btnEkle_Click(sender As Object, e As EventArgs)
        Dim frm As New FrmApartmanEkle()
        ' The grid is reloaded only when the dialog returns OK, which FrmApartmanEkle sets after a
        ' successful insert.
        If frm.ShowDialog() = DialogResult.OK Then
            LoadApartman()
        End If
        frm.Dispose()
    End Sub

    Private Sub btnDuzenle_Click(sender As Object, e As EventArgs)
        ' Edit and delete both need a selected row, and with none they only show a message.
        If dgvApartman.SelectedRows.Count = 0 Then
            MessageBox.Show("Düzenlemek için kayıt seçin.")
            Return
        End If

        ' Only the first selected row is used; its hidden ApartmanID goes to the edit dialog,
        ' which loads that record itself.
        Dim secilenId As Integer = CInt(dgvApartman.SelectedRows(0).Cells("ApartmanID").Value)
        Dim frm As New FrmApartmanDuzenle(secilenId)
        If frm.ShowDialog() = DialogResult.OK Then
            LoadApartman()
        End If
        frm.Dispose()
    End Sub

    Private Sub btnSil_Click(sender As Object, e As EventArgs)
        If dgvApartman.SelectedRows.Count = 0 Then
            MessageBox.Show("Silmek için kayıt seçin.")
            Return
        End If

        ' Answering No ends the handler before any database work.
        If MessageBox.Show("Bu apartmanı silmek istiyor musunuz?", "Onay", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
            Return
        End If

        Dim id As Integer = CInt(dgvApartman.SelectedRows(0).Cells("ApartmanID").Value)
        Using con As New SqlConnection(conStr)
            con.Open()
            ' The delete runs only when no flats reference this building; with one or more, the
            ' handler returns inside the Using block, so the connection is still disposed and no
            ' success message or reload follows.
            Dim check As New SqlCommand("SELECT COUNT(*) FROM Daireler WHERE ApartmanID=@id", con)
            check.Parameters.AddWithValue("@id", id)
            If CInt(check.ExecuteScalar()) > 0 Then
                MessageBox.Show("Bu apartmanda kayıtlı daireler var!")
                Return
            End If

            Dim cmd As New SqlCommand("DELETE FROM Apartman WHERE ApartmanID=@id", con)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using

        ' Shown after the delete command has run, and the grid is then read again so the removed
        ' row disappears.
        MessageBox.Show("Apartman silindi.")
        LoadApartman()
    End Sub

End Class
