Imports System.Data.SqlClient

''' <summary>
''' Window that lists flats joined to their building name, filters them by the building chosen in
''' the combo box, and opens add/edit dialogs or deletes a flat. After each change it reloads the
''' grid.
''' </summary>
Public Class FrmDaireler

    ''' <summary>
    ''' All controls are created in code by InitializeControls. The window is a fixed-size dialog
    ''' centred on its parent.
    ''' </summary>
    Public Sub New()
        Text = "Daire Yönetimi"
        Size = New Size(820, 470)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.WhiteSmoke
        FormBorderStyle = FormBorderStyle.FixedDialog
        InitializeControls()
    End Sub

    Private Sub InitializeControls()
        Dim lblApartman = New Label() With {.Text = "Apartman:", .Location = New Point(20, 0), .Size = New Size(80, 20)}
        Controls.Add(lblApartman)

        ' DropDownList keeps the user from typing free text, so the only selections are building
        ' rows or no selection (-1).
        cmbApartman = New ComboBox() With {
            .Location = New Point(20, 20),
            .Size = New Size(200, 25),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        AddHandler cmbApartman.SelectedIndexChanged, AddressOf cmbApartman_SelectedIndexChanged
        Controls.Add(cmbApartman)

        ' Read-only, full-row selection with no blank new-row line, so SelectedRows(0) is always a
        ' real flat row.
        dgvDaireler = New DataGridView() With {
            .Location = New Point(20, 60),
            .Size = New Size(770, 320),
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .AllowUserToAddRows = False
        }
        Controls.Add(dgvDaireler)

        btnEkle = New Button() With {
            .Text = "➕ Ekle",
            .Location = New Point(20, 395),
            .Size = New Size(100, 32),
            .BackColor = Color.SteelBlue,
            .ForeColor = Color.White
        }
        btnDuzenle = New Button() With {
            .Text = "✏️ Düzenle",
            .Location = New Point(140, 395),
            .Size = New Size(100, 32),
            .BackColor = Color.Orange,
            .ForeColor = Color.White
        }
        btnSil = New Button() With {
            .Text = "🗑️ Sil",
            .Location = New Point(260, 395),
            .Size = New Size(100, 32),
            .BackColor = Color.Red,
            .ForeColor = Color.White
        }


        ' Handlers are attached in code rather than with Handles, because the controls are created
        ' at run time.
        AddHandler btnEkle.Click, AddressOf btnEkle_Click
        AddHandler btnDuzenle.Click, AddressOf btnDuzenle_Click
        AddHandler btnSil.Click, AddressOf btnSil_Click
        Controls.AddRange({btnEkle, btnDuzenle, btnSil})
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        LoadApartmanlar()
        ' The call with no argument uses the default -1, which lists flats from every building.
        LoadDaireler()                       ' Apartman seçili değilken de genel listeyi göster
    End Sub

    Private Sub LoadApartmanlar()
        Using conn As New SqlConnection(conStr)
            Using da As New SqlDataAdapter("SELECT ApartmanID, ApartmanAdi FROM Apartman ORDER BY ApartmanAdi", conn)
                Dim dt As New DataTable()
                da.Fill(dt)
                ' DataSource is bound before ValueMember, so change events raised during binding
                ' can see SelectedValue as a DataRowView. The handler below checks for that case.
                cmbApartman.DataSource = dt
                cmbApartman.DisplayMember = "ApartmanAdi"
                cmbApartman.ValueMember = "ApartmanID"
                ' Setting the index to -1 raises SelectedIndexChanged, which loads the unfiltered
                ' list.
                cmbApartman.SelectedIndex = -1      ' Otomatik seçimi kaldır
            End Using
        End Using
    End Sub

    Private Sub cmbApartman_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' No selection means no filter: -1 is passed, and LoadDaireler treats any value of 0 or
        ' below as "all buildings".
        If cmbApartman.SelectedIndex = -1 OrElse cmbApartman.SelectedValue Is Nothing Then
            LoadDaireler(-1)
            Return
        End If
        Dim apartmanID As Integer = 0
        If TypeOf cmbApartman.SelectedValue Is DataRowView Then
            apartmanID = Convert.ToInt32(CType(cmbApartman.SelectedValue, DataRowView)("ApartmanID"))
        Else
            ' If parsing fails, apartmanID stays 0, and LoadDaireler(0) shows all flats rather
            ' than an empty list.
            Integer.TryParse(cmbApartman.SelectedValue.ToString(), apartmanID)
        End If
        LoadDaireler(apartmanID)
    End Sub

    Private Sub LoadDaireler(Optional apartmanID As Integer = -1)
        Using conn As New SqlConnection(conStr)
            Using da As New SqlDataAdapter()
                Dim sql As String =
                    "SELECT a.ApartmanAdi, d.DaireNo, d.Malik, d.Kat, d.Blok, d.Borc, d.SonOdeme, d.ApartmanID " &
                    "FROM Daireler d INNER JOIN Apartman a ON d.ApartmanID = a.ApartmanID"

                ' Only positive IDs add a WHERE clause.
                If apartmanID > 0 Then
                    sql &= " WHERE d.ApartmanID=@id"
                    da.SelectCommand = New SqlCommand(sql, conn)
                    da.SelectCommand.Parameters.AddWithValue("@id", apartmanID)
                Else
                    da.SelectCommand = New SqlCommand(sql, conn)
                End If

                ' ORDER BY must follow any WHERE. The command already holds the earlier text, so
                ' CommandText is reassigned here. Example: ID 3 gives "... WHERE d.ApartmanID=@id
                ' ORDER BY d.DaireNo".
                sql &= " ORDER BY d.DaireNo"
                da.SelectCommand.CommandText = sql

                Dim dt As New DataTable()
                da.Fill(dt)
                dgvDaireler.DataSource = dt

                ' ApartmanID stays in the table so edit and delete can read it from the row, but
                ' it is hidden from the user.
                If dgvDaireler.Columns.Contains("ApartmanID") Then
                    dgvDaireler.Columns("ApartmanID").Visible = False
                End If
            End Using
        End Using
    End Sub


    Private Sub btnDuzenle_Click(sender As Object, e As EventArgs)
        If dgvDaireler.SelectedRows.Count = 0 Then Return
        ' apartmanID'yi de yakala
        Dim row = dgvDaireler.SelectedRows(0)
        Dim daireNo = row.Cells("DaireNo").Value.ToString()
        Dim apartmanID As Integer
        If dgvDaireler.Columns.Contains("ApartmanID") Then
            ' Reads the hidden column, which the SELECT above always returns.
            apartmanID = Convert.ToInt32(row.Cells("ApartmanID").Value)
        Else
            apartmanID = CInt(cmbApartman.SelectedValue)
        End If

        Dim duz As New FrmDaireDuzenle(daireNo, apartmanID)
        If duz.ShowDialog() = DialogResult.OK Then
            ' The reload goes through the combo box handler, so the chosen building stays filtered.
            cmbApartman_SelectedIndexChanged(Nothing, Nothing)
        End If
        duz.Dispose()
    End Sub


    Private Sub btnEkle_Click(sender As Object, e As EventArgs)
        Using ekleForm As New FrmDaireEkle()
            If ekleForm.ShowDialog() = DialogResult.OK Then
                cmbApartman_SelectedIndexChanged(Nothing, Nothing)
            End If
        End Using

    End Sub

    Private Sub btnSil_Click(sender As Object, e As EventArgs)
        If dgvDaireler.SelectedRows.Count = 0 Then Return

        Dim row = dgvDaireler.SelectedRows(0)
        ' Yine apartmanAdi yerine daireNo ve apartmanID kullan
        Dim daireNo = row.Cells("DaireNo").Value.ToString()
        ' The delete matches both the building ID and the flat number, so only that building's
        ' flat with this number is removed.
        Dim apartmanID = Convert.ToInt32(row.Cells("ApartmanID").Value)

        ' The box offers only Yes and No, so anything other than No goes on to delete.
        If MessageBox.Show($"{daireNo} silinsin mi?",
                           "Onay",
                           MessageBoxButtons.YesNo) = DialogResult.No Then Return

        ' The connection is opened just for this one command and is closed when the Using block
        ' ends.
        Using conn As New SqlConnection(conStr),
      cmd As New SqlCommand("DELETE FROM Daireler WHERE ApartmanID=@Aid AND DaireNo=@No", conn)
            cmd.Parameters.AddWithValue("@Aid", apartmanID)
            cmd.Parameters.AddWithValue("@No", daireNo)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using

        cmbApartman_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub FrmDaireler_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' The dashboard is refreshed only if one is open; with several open, only the first one
        ' found is updated.
        If Application.OpenForms.OfType(Of FrmDashboard)().Any() Then
            With Application.OpenForms.OfType(Of FrmDashboard)().First()
                .GuncelleOzetKutular()
                .GuncelleBorcluListe()

            End With
        End If
    End Sub
End Class
