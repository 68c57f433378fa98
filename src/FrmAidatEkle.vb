Imports System.Data.SqlClient
Imports System.Globalization

''' <summary>
''' Collects a flat, an amount, an instalment count, a period and a start date, then writes one
''' Aidatlar row per instalment. The flat list is filled when the form loads. The form closes after
''' all rows are written, or through the cancel button.
''' </summary>
Public Class FrmAidatEkle
    Inherits Form

    Public Sub New()

        Text = "Aidat Ekle"
        Size = New Size(420, 360)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.WhiteSmoke
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        Font = New Font("Segoe UI", 10)

        InitializeControls()
    End Sub

    Private Sub InitializeControls()

        ' Başlık
        lblBaslik = New Label() With {
            .Text = "Yeni Aidat Ekle",
            .Dock = DockStyle.Top,
            .Height = 45,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .BackColor = Color.SteelBlue,
            .ForeColor = Color.White
        }
        Controls.Add(lblBaslik)

        ' Daire
        lblDaire = New Label() With {.Text = "Daire", .Location = New Point(25, 65)}
        cmbDaire = New ComboBox() With {
            .Location = New Point(140, 62),
            .Size = New Size(230, 25),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }

        ' Tutar
        lblTutar = New Label() With {.Text = "Tutar", .Location = New Point(25, 100)}
        txtTutar = New TextBox() With {.Location = New Point(140, 97), .Size = New Size(230, 25)}

        ' Taksit
        lblTaksit = New Label() With {.Text = "Taksit", .Location = New Point(25, 135)}
        ' The bounds keep the instalment count between 1 and 36, so the insert loop in
        ' btnKaydet_Click always runs at least once.
        nudTaksit = New NumericUpDown() With {
            .Location = New Point(140, 132),
            .Minimum = 1,
            .Maximum = 36,
            .Value = 1,
            .Size = New Size(60, 25)
        }

        ' Periyot
        lblPeriyot = New Label() With {.Text = "Periyot", .Location = New Point(215, 135)}
        cmbPeriyot = New ComboBox() With {
            .Location = New Point(270, 132),
            .Size = New Size(100, 25),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' btnKaydet_Click compares the period by its displayed text: exactly "Aylık" means monthly
        ' steps and any other choice means weekly steps; index 0 makes monthly the default.
        cmbPeriyot.Items.AddRange({"Aylık", "Haftalık"})
        cmbPeriyot.SelectedIndex = 0

        ' Tarih
        lblTarih = New Label() With {.Text = "Başlangıç Tarihi", .Location = New Point(25, 170)}
        dtpTarih = New DateTimePicker() With {
            .Location = New Point(140, 167),
            .Size = New Size(230, 25),
            .Format = DateTimePickerFormat.Short
        }

        ' Butonlar
        btnKaydet = New Button() With {
            .Text = "💾 Kaydet",
            .Size = New Size(120, 40),
            .Location = New Point(90, 230),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        btnKaydet.FlatAppearance.BorderSize = 0
        AddHandler btnKaydet.Click, AddressOf btnKaydet_Click

        btnIptal = New Button() With {
            .Text = "✖ İptal",
            .Size = New Size(120, 40),
            .Location = New Point(220, 230),
            .BackColor = Color.Gray,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        btnIptal.FlatAppearance.BorderSize = 0
        AddHandler btnIptal.Click, Sub() Me.Close()

        ' Controls
        Controls.AddRange(New Control() {lblDaire, cmbDaire, lblTutar, txtTutar, lblTaksit, nudTaksit,
                           lblPeriyot, cmbPeriyot, lblTarih, dtpTarih,
                           btnKaydet, btnIptal})
    End Sub

    ''' <summary>
    ''' Flats are read when the form loads rather than in the constructor, and a database error
    ''' raised here is not caught by this form.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        LoadDaireler()
    End Sub

    Private Sub LoadDaireler()
        Using con As New SqlConnection(conStr)
            con.Open()
            ' KeyValue packs DaireNo and ApartmanID into one "flat;building" string because
            ' ValueMember holds a single column while the insert needs both; Goster is the text
            ' the user sees, the building name followed by " - Daire " and the flat number.
            Dim cmd As New SqlCommand("
                SELECT 
                    d.DaireNo,
                    d.ApartmanID,
                    a.ApartmanAdi,
                    (a.ApartmanAdi + ' - Daire ' + CAST(d.DaireNo AS NVARCHAR)) AS Goster,
                    CAST(d.DaireNo AS NVARCHAR) + ';' + CAST(d.ApartmanID AS NVARCHAR) AS KeyValue
                FROM Daireler d
                INNER JOIN Apartman a ON d.ApartmanID = a.ApartmanID
                ORDER BY a.ApartmanAdi, d.DaireNo
            ", con)

            Dim dt As New DataTable()
            dt.Load(cmd.ExecuteReader())
            cmbDaire.DataSource = dt
            cmbDaire.DisplayMember = "Goster"
            cmbDaire.ValueMember = "KeyValue"
            ' No flat is preselected after binding, so the user must pick one; btnKaydet_Click
            ' rejects index -1 with a message.
            cmbDaire.SelectedIndex = -1
        End Using
    End Sub

    Private Sub btnKaydet_Click(sender As Object, e As EventArgs)
        Try
            If cmbDaire.SelectedIndex = -1 Then
                MessageBox.Show("Lütfen daire seçin!")
                Return
            End If

            ' A comma is turned into a dot and the text is parsed with the invariant culture, so
            ' "12,50" and "12.50" both give 12.5.
            Dim tutarDecimal As Decimal = 0

            If Not Decimal.TryParse(txtTutar.Text.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, tutarDecimal) Then
                MessageBox.Show("Geçerli bir tutar girin!")
                Return
            End If

            ' Splitting KeyValue gives the flat number first and the building ID second, e.g.
            ' "5;12" yields flat 5 in building 12.
            Dim parcalar() As String = cmbDaire.SelectedValue.ToString().Split(";"c)
            Dim secilenDaire As Integer = Convert.ToInt32(parcalar(0))
            Dim secilenApartman As Integer = Convert.ToInt32(parcalar(1))

            ' Parses the same normalized text that TryParse already accepted; every instalment row
            ' receives this full amount, e.g. 3 instalments of 500 write three rows of 500.
            Dim tutar As Decimal = Convert.ToDecimal(txtTutar.Text.Replace(",", "."), CultureInfo.InvariantCulture)
            Dim taksitSayisi As Integer = CInt(nudTaksit.Value)
            Dim periyot As String = cmbPeriyot.Text
            Dim baslangicTarihi As Date = dtpTarih.Value.Date

            Using con As New SqlConnection(conStr)
                con.Open()

                ' One open connection and one command are reused for all instalments, and the
                ' parameters are cleared on each pass so the four names are not added twice.
                Using cmd As New SqlCommand("", con)
                    For i As Integer = 0 To taksitSayisi - 1
                        ' Instalment i falls i months after the start for monthly, or i*7 days
                        ' after it for weekly, e.g. 3 weekly instalments land on the start date,
                        ' +7 and +14 days; AddMonths keeps the day of month where it exists and
                        ' otherwise uses the month's last day, so a start on the 31st gives the
                        ' 30th in a 30-day month.
                        Dim odemeTarihi As Date = If(periyot = "Aylık", baslangicTarihi.AddMonths(i), baslangicTarihi.AddDays(i * 7))
                        cmd.CommandText = "
                            INSERT INTO Aidatlar
                            (DaireNo, ApartmanID, Tarih, Tutar)
                            VALUES (@dno, @aid, @tarih, @tutar)"

                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@dno", secilenDaire)
                        cmd.Parameters.AddWithValue("@aid", secilenApartman)
                        cmd.Parameters.AddWithValue("@tarih", odemeTarihi)
                        cmd.Parameters.AddWithValue("@tutar", tutar)

                        cmd.ExecuteNonQuery()
                    Next
                End Using
            End Using

            ' Reached only after every instalment row was inserted; the form then closes without
            ' setting a DialogResult.
            MessageBox.Show("Aidat başarıyla eklendi.", "Başarılı", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()

        Catch ex As Exception
            ' Any exception from the key conversion, the database or the insert loop is shown
            ' here, and the form stays open.
            MessageBox.Show("Hata: " & ex.Message, "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
