Imports System.Data.SqlClient

Partial Public Class FrmTahsilat
    Inherits Form

    ''' <summary>
    ''' Size is set before InitializeControls because the button row and grid height are computed
    ''' from ClientSize at that moment; the list is loaded immediately, so conStr must already hold
    ''' a working connection string when this form is created.
    ''' </summary>
    Public Sub New()
        Me.Text = "Tahsilatlar"
        Me.Size = New Size(600, 500)
        Me.StartPosition = FormStartPosition.CenterScreen

        InitializeControls()
        LoadTahsilatlar()
    End Sub

    Private Sub InitializeControls()
        ' Read-only with full-row selection, so the edit and delete handlers can always take the
        ' ID from SelectedRows(0); anchoring on all four sides makes the grid grow with the form.
        dgvTahsilatlar = New DataGridView() With {
            .Location = New Point(20, 20),
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        }
        Me.Controls.Add(dgvTahsilatlar)

        Dim buttonHeight As Integer = 40
        Dim bottomMargin As Integer = 20
        ' Buttons sit 20 pixels above the bottom edge: a client height of 460, for example, puts
        ' their top at 460 - 40 - 20 = 400.
        Dim buttonsYPosition As Integer = Me.ClientSize.Height - buttonHeight - bottomMargin

        ' Ekle butonu
        btnEkle = New Button() With {
        .Text = "Ekle",
        .Size = New Size(120, buttonHeight),
        .BackColor = Color.SeaGreen,
        .ForeColor = Color.White,
        .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 10, FontStyle.Bold),
        .Location = New Point(50, buttonsYPosition),
        .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
    }

        ' Düzenle butonu (ortada)
        btnDuzenle = New Button() With {
        .Text = "Düzenle",
        .Size = New Size(120, buttonHeight),
        .BackColor = Color.Orange,
        .ForeColor = Color.White,
        .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 10, FontStyle.Bold),
        .Location = New Point((Me.ClientSize.Width - 120) \ 2, buttonsYPosition),
        .Anchor = AnchorStyles.Bottom
    }

        ' Sil butonu (sağda)
        btnSil = New Button() With {
        .Text = "Sil",
        .Size = New Size(120, buttonHeight),
        .BackColor = Color.Red,
        .ForeColor = Color.White,
        .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 10, FontStyle.Bold),
        .Location = New Point(Me.ClientSize.Width - 120 - 50, buttonsYPosition),
        .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
    }
        ' Leaves a 10-pixel gap above the buttons: with the buttons at 400 and the grid top at 20,
        ' the grid is 400 - 20 - 10 = 370 high and 40 narrower than the client area.
        dgvTahsilatlar.Size = New Size(Me.ClientSize.Width - 40, buttonsYPosition - dgvTahsilatlar.Top - 10)

        ' Butonları forma ekle
        Me.Controls.Add(btnEkle)
        ' The middle button is anchored only to the bottom, so on resize it stays centred
        ' horizontally while the other two hold to their corners.
        Me.Controls.Add(btnDuzenle)
        Me.Controls.Add(btnSil)

        ' Eventler
        AddHandler btnEkle.Click, AddressOf btnEkle_Click
        AddHandler btnDuzenle.Click, AddressOf btnDuzenle_Click
        AddHandler btnSil.Click, AddressOf btnSil_Click
    End Sub

    ' Veritabanından tahsilatları çek ve DataGridView'e yükle
    Public Sub LoadTahsilatlar()
        Using conn As New SqlConnection(conStr)
            conn.Open()
            ' Newest payments come first; the ID column must stay in this query because the edit
            ' and delete handlers read it back by name.
            Dim cmd As New SqlCommand("SELECT ID, DaireNo, ApartmanID, Tarih, Tutar FROM Tahsilatlar ORDER BY Tarih DESC", conn)
            Dim dt As New DataTable()
            ' The DataTable reads every row before the Using block closes the connection, so the
            ' grid is bound to an in-memory copy and each call replaces it with fresh data.
            dt.Load(cmd.ExecuteReader())
            dgvTahsilatlar.DataSource = dt
        End Using
    End Sub

    ' Yeni tahsilat eklemek için FrmTahsilatEkle aç
    Private Sub btnEkle_Click(sender As Object, e As EventArgs)
        Dim frm As New FrmTahsilatEkle()
        ' ShowDialog blocks until the add form is closed, so the reload below shows every payment
        ' inserted meanwhile.
        frm.ShowDialog()
        frm.Dispose()
        LoadTahsilatlar() ' Liste güncelle
    End Sub

    ' Seçilen tahsilatı düzenlemek için FrmTahsilatDuzenle aç
    Private Sub btnDuzenle_Click(sender As Object, e As EventArgs)
        If dgvTahsilatlar.SelectedRows.Count = 0 Then
            MessageBox.Show("Önce bir tahsilat seçin!")
            Exit Sub
        End If

        ' The edit form keeps this ID as its only key for loading, updating and deleting the
        ' record.
        Dim tahsilatID = Convert.ToInt32(dgvTahsilatlar.SelectedRows(0).Cells("ID").Value)
        Dim frm As New FrmTahsilatDuzenle(tahsilatID)
        frm.ShowDialog()
        frm.Dispose()
        ' Runs once the edit form closes, whether it updated, deleted or was simply closed.
        LoadTahsilatlar() ' Liste güncelle
    End Sub

    ' Seçilen tahsilatı sil
    Private Sub btnSil_Click(sender As Object, e As EventArgs)
        If dgvTahsilatlar.SelectedRows.Count = 0 Then
            MessageBox.Show("Önce bir tahsilat seçin!")
            Exit Sub
        End If

        ' Only an explicit No stops here; Yes goes on to delete the row by its ID.
        If MessageBox.Show("Seçilen tahsilatı silmek istediğinize emin misiniz?", "Onay", MessageBoxButtons.YesNo) = DialogResult.No Then
            Exit Sub
        End If

        Dim tahsilatID = Convert.ToInt32(dgvTahsilatlar.SelectedRows(0).Cells("ID").Value)
        Using conn As New SqlConnection(conStr)
            conn.Open()
            Dim cmd As New SqlCommand("DELETE FROM Tahsilatlar WHERE ID=@id", conn)
            cmd.Parameters.AddWithValue("@id", tahsilatID)
            cmd.ExecuteNonQuery()
        End Using
        LoadTahsilatlar() ' Liste güncelle
    End Sub

    Private Sub FrmTahsilat_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Only the first open dashboard is refreshed; if none is open, closing this form does
        ' nothing more.
        Dim dashboard = Application.OpenForms.OfType(Of FrmDashboard).FirstOrDefault()
        If dashboard IsNot Nothing Then
            dashboard.GuncelleOzetKutular()   ' Özet kutularını güncelle
            dashboard.GuncelleBorcluListe()
        End If
    End Sub
End Class
