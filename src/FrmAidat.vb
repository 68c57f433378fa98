''' <summary>
''' Builds every control in code from the constructor and fills the grid on Load. After each add,
''' edit or delete it re-runs LoadAidatlar, so the grid shows fresh database rows and is never
''' patched in place.
''' </summary>
Public Class FrmAidat
    Inherits Form

    ''' <summary>
    ''' Read-only, single-select, full-row grid, so SelectedRows holds zero or one row, and that
    ''' row's hidden AidatID cell is the key the edit and delete handlers act on.
    ''' </summary>
    Private dgvAidatlar As DataGridView
    Private btnEkle, btnDuzenle, btnSil As Button
    Private lblBaslik As Label
    Private btnKapat As Button

    ''' <summary>
    ''' Form-level properties are set before InitializeControls, so any control created without its
    ''' own Font inherits the form's Segoe UI 10.
    ''' </summary>
    Public Sub New()
        Me.Text = "Aidat Listesi"
        Me.Size = New Size(700, 450)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Font = New Font("Segoe UI", 10)

        InitializeControls()
    End Sub

    '===============================
    '    ARAYÜZ BİLEŞENLERİ
    '===============================
    Private Sub InitializeControls()
        ' Başlık
        lblBaslik = New Label() With {
            .Text = "Aidat Listesi",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Dock = DockStyle.Top,
            .Height = 45,
            .BackColor = Color.SteelBlue,
            .ForeColor = Color.White
        }
        ' The header is the only docked control and everything else uses a fixed Location, which
        ' is why the grid starts at y=60, just below the 45-pixel header.
        Me.Controls.Add(lblBaslik)

        ' DataGridView
        dgvAidatlar = New DataGridView() With {
            .Location = New Point(15, 60),
            .Size = New Size(650, 280),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .RowTemplate = New DataGridViewRow() With {.Height = 28}
        }

        ' Güzel tablo stili
        dgvAidatlar.EnableHeadersVisualStyles = False
        ' These header colours only show because EnableHeadersVisualStyles was turned off on the
        ' line above; with visual styles on, the system theme paints the headers instead.
        dgvAidatlar.ColumnHeadersDefaultCellStyle.BackColor = Color.SteelBlue
        dgvAidatlar.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvAidatlar.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)

        Me.Controls.Add(dgvAidatlar)

        ' Yeni Aidat Butonu
        btnEkle = New Button() With {
            .Text = "➕ Yeni Aidat",
            .Size = New Size(140, 40),
            .Location = New Point(20, 355),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        btnEkle.FlatAppearance.BorderSize = 0
        ' Handlers are attached with AddHandler because the buttons are created at runtime rather
        ' than declared WithEvents.
        AddHandler btnEkle.Click, AddressOf btnEkle_Click
        Me.Controls.Add(btnEkle)

        ' Düzenle Butonu
        btnDuzenle = New Button() With {
            .Text = "✏ Düzenle",
            .Size = New Size(140, 40),
            .Location = New Point(180, 355),
            .BackColor = Color.DarkOrange,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        btnDuzenle.FlatAppearance.BorderSize = 0
        AddHandler btnDuzenle.Click, AddressOf btnDuzenle_Click
        Me.Controls.Add(btnDuzenle)

        ' Sil Butonu
        btnSil = New Button() With {
            .Text = "🗑 Sil",
            .Size = New Size(140, 40),
            .Location = New Point(340, 355),
            .BackColor = Color.Firebrick,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        btnSil.FlatAppearance.BorderSize = 0
        AddHandler btnSil.Click, AddressOf btnSil_Click
        Me.Controls.Add(btnSil)

        ' Kapat
        btnKapat = New Button() With {
            .Text = "✖ Kapat",
            .Size = New Size(140, 40),
            .Location = New Point(500, 355),
            .BackColor = Color.DimGray,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        btnKapat.FlatAppearance.BorderSize = 0
        AddHandler btnKapat.Click, AddressOf btnKapat_Click
        Me.Controls.Add(btnKapat)
    End Sub

    '===============================
    '    EVENTLER
    '===============================
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Runs after the base call, so Load subscribers have already run when the grid is first
        ' filled.
        LoadAidatlar()
    End Sub

    Private Sub btnKapat_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    '===============================
    '    LISTE YÜKLEME
    '===============================
    Public Sub LoadAidatlar()
        ' Opens a fresh connection and binds a new DataTable on every call, so the grid's columns
        ' are generated from the SELECT aliases; renaming a selected column breaks the
        ' Columns(...) lookups below.
        Using conn As New SqlClient.SqlConnection(conStr)
            conn.Open()

            ' A payment is matched to its flat on both DaireNo and ApartmanID. Because the joins
            ' are inner, a payment whose flat or building row is missing is left out of the list.
            ' Rows come newest Tarih first.
            Dim query As String = "
            SELECT 
                a.AidatID,
                ap.ApartmanAdi,
                d.DaireNo,
                d.Malik,
                a.Tarih,
                a.Tutar
            FROM Aidatlar a
            INNER JOIN Daireler d 
                ON a.DaireNo = d.DaireNo 
               AND a.ApartmanID = d.ApartmanID
            INNER JOIN Apartman ap 
                ON d.ApartmanID = ap.ApartmanID
            ORDER BY a.Tarih DESC
        "

            Dim cmd As New SqlClient.SqlCommand(query, conn)
            Dim dt As New DataTable()
            ' dt.Load reads the whole result into memory before binding, so the grid holds a
            ' snapshot until the next reload.
            dt.Load(cmd.ExecuteReader())

            dgvAidatlar.DataSource = dt

            ' AidatID stays in the bound table but hidden, so edit and delete can still read it
            ' from the selected row.
            dgvAidatlar.Columns("AidatID").Visible = False
            dgvAidatlar.Columns("ApartmanAdi").HeaderText = "Apartman"
            dgvAidatlar.Columns("DaireNo").HeaderText = "Daire"
            dgvAidatlar.Columns("Malik").HeaderText = "Malik"
            dgvAidatlar.Columns("Tarih").HeaderText = "Tarih"
            dgvAidatlar.Columns("Tutar").HeaderText = "Tutar"

            ' N2 follows the current culture, so 1250.5 shows as 1,250.50 under en-US or 1.250,50
            ' under tr-TR. The date pattern is fixed to day.month.four-digit year whatever the
            ' culture.
            dgvAidatlar.Columns("Tutar").DefaultCellStyle.Format = "N2"
            dgvAidatlar.Columns("Tarih").DefaultCellStyle.Format = "dd.MM.yyyy"

            dgvAidatlar.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        End Using
    End Sub

    '===============================
    '    CRUD OLAYLARI
    '===============================
    Private Sub btnEkle_Click(sender As Object, e As EventArgs)
        ' The add dialog is modal and disposed by Using; the list is reloaded whatever the dialog
        ' returned.
        Using frm As New FrmAidatEkle()
            frm.ShowDialog()
        End Using
        LoadAidatlar()
    End Sub

    Private Sub btnDuzenle_Click(sender As Object, e As EventArgs)
        ' Empty when the grid has no rows or nothing is selected.
        If dgvAidatlar.SelectedRows.Count = 0 Then
            MessageBox.Show("Lütfen bir kayıt seçin!", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim aidatID As Integer = Convert.ToInt32(dgvAidatlar.SelectedRows(0).Cells("AidatID").Value)

        ' Only the key is passed; FrmAidatDuzenle reads the record itself from the database.
        Using frm As New FrmAidatDuzenle(aidatID)
            frm.ShowDialog()
        End Using

        ' Reloads even after a cancel, since the dialog's DialogResult is not checked.
        LoadAidatlar()
    End Sub

    Private Sub btnSil_Click(sender As Object, e As EventArgs)
        If dgvAidatlar.SelectedRows.Count = 0 Then
            MessageBox.Show("Lütfen bir kayıt seçin!", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim res = MessageBox.Show("Seçili aidat silinsin mi?", "Onay", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        ' Only an explicit No stops here; Yes falls through to the delete.
        If res = DialogResult.No Then Return

        Dim aidatID As Integer = Convert.ToInt32(dgvAidatlar.SelectedRows(0).Cells("AidatID").Value)

        Using conn As New SqlClient.SqlConnection(conStr)
            conn.Open()
            ' The parameterised DELETE targets a single AidatID. If that row is already gone, it
            ' affects zero rows with no message, and the reload then shows the current state.
            Dim cmd As New SqlClient.SqlCommand("DELETE FROM Aidatlar WHERE AidatID=@id", conn)
            cmd.Parameters.AddWithValue("@id", aidatID)
            cmd.ExecuteNonQuery()
        End Using

        LoadAidatlar()
    End Sub


    Private Sub FrmAidat_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Runs on every close, even if nothing changed. If a FrmDashboard is open, its two update
        ' methods are called; with none open, nothing happens.
        Dim dashboard = Application.OpenForms.OfType(Of FrmDashboard)().FirstOrDefault()
        If dashboard IsNot Nothing Then
            dashboard.GuncelleOzetKutular()
            dashboard.GuncelleBorcluListe()
        End If
    End Sub

End Class
