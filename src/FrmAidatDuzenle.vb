Imports System.Globalization

''' <summary>
''' Edits one Aidatlar row identified by AidatID. The constructor stores the key, OnLoad fills the
''' flat list and then the record's values, and the update and delete buttons write to the database
''' and close with DialogResult OK.
''' </summary>
Public Class FrmAidatDuzenle
    Inherits Form

    ''' <summary>
    ''' Set once by the constructor and used as the WHERE key of the SELECT, UPDATE and DELETE.
    ''' </summary>
    Private AidatID As Integer

    ' ---- UI ----
    Private lblBaslik As Label
    ''' <summary>
    ''' Each flat's combo value is a "DaireNo;ApartmanID" string, so the chosen flat and its
    ''' building travel together until btnGuncelle_Click splits them.
    ''' </summary>
    Private lblDaire As Label, cmbDaire As ComboBox
    Private lblTutar As Label, txtTutar As TextBox
    Private lblTarih As Label, dtpTarih As DateTimePicker
    Private btnGuncelle As Button, btnSil As Button, btnIptal As Button

    Public Sub New(_aidatID As Integer)
        AidatID = _aidatID
        Me.Text = "Aidat Düzenle"
        Me.Size = New Size(420, 320)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Font = New Font("Segoe UI", 10)

        InitializeControls()
    End Sub

    Private Sub InitializeControls()
        lblBaslik = New Label() With {
            .Text = "Aidat Düzenle",
            .Dock = DockStyle.Top,
            .Height = 45,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .BackColor = Color.DarkOrange,
            .ForeColor = Color.White
        }
        Me.Controls.Add(lblBaslik)

        ' Daire
        lblDaire = New Label() With {.Text = "Daire", .Location = New Point(25, 65)}
        ' DropDownList forbids typed text, so SelectedValue is either a KeyValue from the bound
        ' table or nothing.
        cmbDaire = New ComboBox() With {
            .Location = New Point(140, 62),
            .Size = New Size(230, 25),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }

        ' Tutar
        lblTutar = New Label() With {.Text = "Tutar", .Location = New Point(25, 105)}
        txtTutar = New TextBox() With {
            .Location = New Point(140, 102),
            .Size = New Size(230, 25)
        }

        ' Tarih
        lblTarih = New Label() With {.Text = "Tarih", .Location = New Point(25, 145)}
        ' The picker also carries a time of day, but only the date part is saved.
        dtpTarih = New DateTimePicker() With {
            .Location = New Point(140, 142),
            .Size = New Size(230, 25),
            .Format = DateTimePickerFormat.Short
        }

        ' Butonlar
        btnGuncelle = New Button() With {
            .Text = "✔ Güncelle",
            .Size = New Size(110, 40),
            .Location = New Point(60, 210),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        btnGuncelle.FlatAppearance.BorderSize = 0
        AddHandler btnGuncelle.Click, AddressOf btnGuncelle_Click

        btnSil = New Button() With {
            .Text = "🗑 Sil",
            .Size = New Size(110, 40),
            .Location = New Point(175, 210),
            .BackColor = Color.Firebrick,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        btnSil.FlatAppearance.BorderSize = 0
        AddHandler btnSil.Click, AddressOf btnSil_Click

        btnIptal = New Button() With {
            .Text = "✖ İptal",
            .Size = New Size(110, 40),
            .Location = New Point(290, 210),
            .BackColor = Color.Gray,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        btnIptal.FlatAppearance.BorderSize = 0
        ' Closing this way leaves DialogResult as Cancel; FrmAidat reloads its list anyway.
        AddHandler btnIptal.Click, Sub() Me.Close()

        Me.Controls.AddRange(
        {lblDaire, cmbDaire, lblTutar, txtTutar,
         lblTarih, dtpTarih, btnGuncelle, btnSil, btnIptal})
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' LoadDaireler must run first, because SelectedValue in LoadAidatBilgisi can only match an
        ' item once the combo has its DataSource and ValueMember. Swapped, the flat would not be
        ' pre-selected.
        LoadDaireler()
        LoadAidatBilgisi()
    End Sub

    Private Sub LoadDaireler()
        Using conn As New SqlClient.SqlConnection(conStr)
            conn.Open()

            ' KeyValue joins the two keys with a semicolon, so DaireNo 5 in ApartmanID 2 becomes
            ' "5;2". Goster is the visible text: the building name followed by " - Daire 5". Rows
            ' are sorted by building name, then flat number.
            Dim query As String = "
                SELECT 
                    d.DaireNo,
                    d.ApartmanID,
                    a.ApartmanAdi,
                    (a.ApartmanAdi + ' - Daire ' + CAST(d.DaireNo AS NVARCHAR)) AS Goster,
                    CAST(d.DaireNo AS NVARCHAR) + ';' + CAST(d.ApartmanID AS NVARCHAR) AS KeyValue
                FROM Daireler d
                INNER JOIN Apartman a ON d.ApartmanID = a.ApartmanID
                ORDER BY a.ApartmanAdi, d.DaireNo
            "

            Dim cmd As New SqlClient.SqlCommand(query, conn)
            Dim dt As New DataTable()
            dt.Load(cmd.ExecuteReader())

            ' Binding selects the first flat by default, and that flat stays shown if the record
            ' lookup below finds nothing.
            cmbDaire.DataSource = dt
            cmbDaire.DisplayMember = "Goster"
            cmbDaire.ValueMember = "KeyValue"
        End Using
    End Sub

    Private Sub LoadAidatBilgisi()
        Using conn As New SqlClient.SqlConnection(conStr)
            conn.Open()

            Dim cmd As New SqlClient.SqlCommand("
            SELECT 
                DaireNo,
                ApartmanID,
                Tarih,
                Tutar
            FROM Aidatlar
            WHERE AidatID = @id
        ", conn)

            cmd.Parameters.AddWithValue("@id", AidatID)

            Using r = cmd.ExecuteReader()
                ' If no row has this AidatID, the fields keep their defaults: the first flat, the
                ' picker's current date and an empty amount, which then fails the amount check on
                ' update.
                If r.Read() Then
                    ' Rebuilt with the same "DaireNo;ApartmanID" pattern as the KeyValue column
                    ' (e.g. "5;2") so that SelectedValue finds the flat; the two formats must stay
                    ' identical.
                    Dim key As String = r("DaireNo").ToString() & ";" & r("ApartmanID").ToString()

                    cmbDaire.SelectedValue = key
                    dtpTarih.Value = Convert.ToDateTime(r("Tarih"))
                    ' Uses the current culture's decimal separator, e.g. 1250.5 becomes "1250,50"
                    ' under tr-TR, which the parse in btnGuncelle_Click turns back into 1250.50.
                    txtTutar.Text = Convert.ToDecimal(r("Tutar")).ToString("0.00")
                End If
            End Using
        End Using
    End Sub

    Private Sub btnGuncelle_Click(sender As Object, e As EventArgs)
        Try
            ' -1 means nothing is selected, which happens when the flat list came back empty.
            If cmbDaire.SelectedIndex = -1 Then
                MessageBox.Show("Daire seçiniz!")
                Return
            End If

            ' Splits the combo value back into its two keys, so "5;2" gives {"5", "2"}; any other
            ' number of parts is refused below.
            Dim parca = cmbDaire.SelectedValue.ToString().Split(";")

            If parca.Length <> 2 Then
                MessageBox.Show("Daire bilgisi hatalı!")
                Return
            End If

            Dim daireNo As Integer, apartmanID As Integer

            If Not Integer.TryParse(parca(0), daireNo) OrElse
               Not Integer.TryParse(parca(1), apartmanID) Then
                MessageBox.Show("Daire bilgisi çözülemedi!")
                Return
            End If

            Dim tutar As Decimal

            ' Commas become dots before an invariant-culture parse, so "1250,50" and "1250.50"
            ' both yield 1250.50 whatever the machine's culture.
            If Not Decimal.TryParse(
                       txtTutar.Text.Replace(",", "."),
                       NumberStyles.Any,
                       CultureInfo.InvariantCulture,
                       tutar) Then

                MessageBox.Show("Geçerli bir tutar girin!")
                Return
            End If

            Using conn As New SqlClient.SqlConnection(conStr)
                conn.Open()

                ' All four columns are rewritten, so choosing another flat moves the payment to
                ' that DaireNo and ApartmanID pair.
                Dim cmd As New SqlClient.SqlCommand("
                UPDATE Aidatlar
                SET 
                    DaireNo   = @dno,
                    ApartmanID = @aid,
                    Tarih     = @tarih,
                    Tutar     = @tutar
                WHERE AidatID = @id
            ", conn)

                cmd.Parameters.AddWithValue("@dno", daireNo)
                cmd.Parameters.AddWithValue("@aid", apartmanID)
                ' .Date drops the picker's time, so midnight of the chosen day is stored.
                cmd.Parameters.AddWithValue("@tarih", dtpTarih.Value.Date)
                cmd.Parameters.AddWithValue("@tutar", tutar)
                cmd.Parameters.AddWithValue("@id", AidatID)
                cmd.ExecuteNonQuery()
            End Using

            MessageBox.Show("Aidat güncellendi.", "Başarılı",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' Setting OK before Close tells the caller the change was saved.
            Me.DialogResult = DialogResult.OK
            Me.Close()

        Catch ex As Exception
            ' Any exception from opening the connection or running the UPDATE lands here. The form
            ' stays open, so the user can correct the values and retry.
            MessageBox.Show("Hata: " & ex.Message, "Hata",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnSil_Click(sender As Object, e As EventArgs)
        Dim res = MessageBox.Show("Bu aidatı silmek istiyor musunuz?",
                                  "Onay", MessageBoxButtons.YesNo,
                                  MessageBoxIcon.Warning)

        ' Only an explicit No stops here; Yes deletes the row by AidatID.
        If res = DialogResult.No Then Return

        Using conn As New SqlClient.SqlConnection(conStr)
            conn.Open()

            Dim cmd As New SqlClient.SqlCommand("
            DELETE FROM Aidatlar
            WHERE AidatID = @id
        ", conn)

            cmd.Parameters.AddWithValue("@id", AidatID)
            cmd.ExecuteNonQuery()
        End Using

        MessageBox.Show("Aidat silindi.", "Bilgi", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' After a delete, the dialog closes with OK just as after an update, and the calling list
        ' reloads without the row.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
