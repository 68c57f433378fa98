' Builds a fixed-size dialog in code for entering one expense (description, amount and date) and
' writes it as a single row to the Giderler table. The constructor lays out the controls and wires
' the save button. Clicking save opens a connection from the shared conStr, inserts the row with
' parameters, and closes the dialog only when the insert succeeds.
Imports System.Data.SqlClient

Public Class FrmGiderGir

    Public Sub New()
        Me.Text = "Gider Gir"
        Me.Size = New Size(400, 250)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = FormBorderStyle.FixedDialog

        InitializeControls()
    End Sub

    ''' <summary>
    ''' Every control is placed by absolute pixel position. Labels sit at x=20 and inputs at x=130,
    ''' with rows 40 pixels apart (y=20, 60, 100). A new row needs its own y, and the save button at
    ''' y=150 would have to move down.
    ''' </summary>
    Private Sub InitializeControls()
        ' Açıklama
        lblAciklama = New Label()
        lblAciklama.Text = "Açıklama"
        lblAciklama.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        lblAciklama.Location = New Point(20, 20)
        lblAciklama.Size = New Size(100, 25)
        Me.Controls.Add(lblAciklama)

        txtAciklama = New TextBox()
        txtAciklama.Location = New Point(130, 20)
        txtAciklama.Size = New Size(230, 25)
        txtAciklama.Font = New Font("Segoe UI", 10)
        Me.Controls.Add(txtAciklama)

        ' Tutar
        lblTutar = New Label()
        lblTutar.Text = "Tutar"
        lblTutar.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        lblTutar.Location = New Point(20, 60)
        lblTutar.Size = New Size(100, 25)
        Me.Controls.Add(lblTutar)

        txtTutar = New TextBox()
        txtTutar.Location = New Point(130, 60)
        txtTutar.Size = New Size(230, 25)
        txtTutar.Font = New Font("Segoe UI", 10)
        Me.Controls.Add(txtTutar)

        ' Tarih
        lblTarih = New Label()
        lblTarih.Text = "Tarih"
        lblTarih.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        lblTarih.Location = New Point(20, 100)
        lblTarih.Size = New Size(100, 25)
        Me.Controls.Add(lblTarih)

        dtpTarih = New DateTimePicker()
        dtpTarih.Location = New Point(130, 100)
        dtpTarih.Size = New Size(230, 25)
        dtpTarih.Font = New Font("Segoe UI", 10)
        ' Short format hides the time, but Value still carries a time of day, and that full value
        ' is what the insert sends.
        dtpTarih.Format = DateTimePickerFormat.Short
        Me.Controls.Add(dtpTarih)

        ' Kaydet butonu
        btnKaydet = New Button()
        btnKaydet.Text = "Kaydet"
        btnKaydet.Size = New Size(100, 35)
        btnKaydet.Location = New Point(130, 150)
        btnKaydet.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        btnKaydet.BackColor = Color.OrangeRed
        btnKaydet.ForeColor = Color.White
        btnKaydet.FlatStyle = FlatStyle.Flat
        AddHandler btnKaydet.Click, AddressOf btnKaydet_Click
        Me.Controls.Add(btnKaydet)
    End Sub

    Private Sub btnKaydet_Click(sender As Object, e As EventArgs)
        Try
            Using con As New SqlConnection(conStr)
                con.Open()
                Dim cmd As New SqlCommand("INSERT INTO Giderler(Aciklama, Tutar, Tarih) VALUES(@aciklama, @tutar, @tarih)", con)
                cmd.Parameters.AddWithValue("@aciklama", txtAciklama.Text)
                ' Convert.ToDecimal parses with the current culture, so "12,50" and "12.50" can
                ' give different amounts. Empty or non-numeric text throws before ExecuteNonQuery
                ' runs, so nothing is written.
                cmd.Parameters.AddWithValue("@tutar", Convert.ToDecimal(txtTutar.Text))
                cmd.Parameters.AddWithValue("@tarih", dtpTarih.Value)
                cmd.ExecuteNonQuery()
            End Using
            MessageBox.Show("Gider kaydedildi!", "Başarılı", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Close is reached only after the insert and the success message. On any exception the
            ' Catch shows the message and the dialog stays open with the entered values.
            Me.Close()
        Catch ex As Exception
            MessageBox.Show("Hata: " & ex.Message, "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
