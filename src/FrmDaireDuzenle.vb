' Edits one row of Daireler (Malik, Kat, Blok, Borc, SonOdeme), identified by the DaireNo and
' ApartmanID pair passed to the constructor. The constructor stores that pair, builds the controls
' and loads the row into them at once. btnKaydet_Click checks the debt amount and writes every
' field back with an UPDATE keyed on the same pair. It then closes with DialogResult.OK, while the
' cancel button closes with DialogResult.Cancel.
Imports System.Data.SqlClient
Imports System.Globalization


Partial Public Class FrmDaireDuzenle
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Together with apartmanID this is the row's key in both the SELECT and the UPDATE; both are
    ''' set only in the constructor.
    ''' </summary>
    Private daireNo As String
    Private apartmanID As Integer

    Public Sub New(secilenDaireNo As String, secilenApartmanID As Integer)
        ' These are stored before the title is built and before LoadDaireBilgileri runs, since
        ' both read them.
        daireNo = secilenDaireNo
        apartmanID = secilenApartmanID

        Me.Text = $"Daire {daireNo} Düzenle"
        Me.Size = New Size(400, 300)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = FormBorderStyle.FixedDialog

        InitializeControls()
        LoadDaireBilgileri()
    End Sub

    Private Sub InitializeControls()
        ' Malik
        Dim lblMalik As New Label() With {.Text = "Malik", .Location = New Point(20, 20), .Size = New Size(100, 25)}
        txtMalik = New TextBox() With {.Location = New Point(130, 20), .Size = New Size(200, 25)}

        ' Kat
        Dim lblKat As New Label() With {.Text = "Kat", .Location = New Point(20, 60), .Size = New Size(100, 25)}
        txtKat = New TextBox() With {.Location = New Point(130, 60), .Size = New Size(200, 25)}

        ' Blok
        Dim lblBlok As New Label() With {.Text = "Blok", .Location = New Point(20, 100), .Size = New Size(100, 25)}
        txtBlok = New TextBox() With {.Location = New Point(130, 100), .Size = New Size(200, 25)}

        ' Borç
        Dim lblBorc As New Label() With {.Text = "Borç", .Location = New Point(20, 140), .Size = New Size(100, 25)}
        txtBorc = New TextBox() With {.Location = New Point(130, 140), .Size = New Size(200, 25)}

        ' Son Ödeme
        Dim lblSonOdeme As New Label() With {.Text = "Son Ödeme", .Location = New Point(20, 180), .Size = New Size(100, 25)}
        dtpSonOdeme = New DateTimePicker() With {
            .Location = New Point(130, 180),
            .Size = New Size(200, 25),
            .Format = DateTimePickerFormat.Short
        }

        ' Butonlar
        btnKaydet = New Button() With {
            .Text = "Kaydet", .Location = New Point(50, 220), .Size = New Size(100, 30),
            .BackColor = Color.SteelBlue, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat
        }
        btnIptal = New Button() With {
            .Text = "İptal", .Location = New Point(200, 220), .Size = New Size(100, 30),
            .BackColor = Color.Gray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat
        }

        AddHandler btnKaydet.Click, AddressOf btnKaydet_Click
        AddHandler btnIptal.Click, Sub(sender, e)
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub

        ' Controls ekle
        Me.Controls.AddRange(New Control() {
            lblMalik, txtMalik, lblKat, txtKat, lblBlok, txtBlok,
            lblBorc, txtBorc, lblSonOdeme, dtpSonOdeme,
            btnKaydet, btnIptal
        })
    End Sub

    Private Sub LoadDaireBilgileri()
        Using con As New SqlConnection(ModuleGenel.conStr)
            con.Open()
            Dim cmd As New SqlCommand("SELECT Malik, Kat, Blok, Borc, SonOdeme FROM Daireler WHERE DaireNo=@DaireNo AND ApartmanID=@ApartmanID", con)
            cmd.Parameters.AddWithValue("@DaireNo", daireNo)
            cmd.Parameters.AddWithValue("@ApartmanID", apartmanID)
            Using rdr As SqlDataReader = cmd.ExecuteReader()
                ' If no row matches, the boxes stay empty and the date picker keeps its default; a
                ' later save then updates zero rows.
                If rdr.Read() Then
                    txtMalik.Text = rdr("Malik").ToString()
                    txtKat.Text = rdr("Kat").ToString()
                    txtBlok.Text = rdr("Blok").ToString()
                    txtBorc.Text = rdr("Borc").ToString()
                    ' A NULL SonOdeme is shown as today's date, so saving without touching the
                    ' picker writes today's date into the row.
                    dtpSonOdeme.Value = CDate(If(IsDBNull(rdr("SonOdeme")), DateTime.Today, rdr("SonOdeme")))
                End If
            End Using
        End Using
    End Sub

    Private Sub btnKaydet_Click(sender As Object, e As EventArgs)
        Dim borcVal As Decimal
        ' Commas become dots and the text is parsed with the invariant culture, so '1250,50' and
        ' '1250.50' both give 1250.50. '1.250,50' becomes '1.250.50' and is rejected, as is an
        ' empty box; nothing is written in either case.
        If Not Decimal.TryParse(txtBorc.Text.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, borcVal) Then
            MessageBox.Show("Borç alanına geçerli bir sayı giriniz!")
            Exit Sub
        End If

        Using con As New SqlConnection(ModuleGenel.conStr)
            con.Open()
            Dim cmd As New SqlCommand("
            UPDATE Daireler 
            SET Malik=@Malik, Kat=@Kat, Blok=@Blok, Borc=@Borc, SonOdeme=@SonOdeme
            WHERE DaireNo=@DaireNo AND ApartmanID=@ApartmanID", con)

            ' Malik, Kat and Blok are written exactly as typed, untrimmed and possibly empty.
            cmd.Parameters.AddWithValue("@Malik", txtMalik.Text)
            cmd.Parameters.AddWithValue("@Kat", txtKat.Text)
            cmd.Parameters.AddWithValue("@Blok", txtBlok.Text)
            cmd.Parameters.Add("@Borc", SqlDbType.Decimal).Value = borcVal
            ' Because the parameter is typed as Date, only the day part of the picker value is
            ' stored.
            cmd.Parameters.Add("@SonOdeme", SqlDbType.[Date]).Value = dtpSonOdeme.Value
            cmd.Parameters.AddWithValue("@DaireNo", daireNo)
            cmd.Parameters.AddWithValue("@ApartmanID", apartmanID)

            cmd.ExecuteNonQuery()
        End Using

        ' The caller can test for OK to know that the UPDATE was run.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
