' Edits the program's key=value settings file and the signed-in user's login in one dialog. The
' constructor builds the controls, then LoadAyarlar fills the server box and theme list from
' ModuleGenel.SettingsFile and sets ModuleLanguage.CurrentLang. btnKaydet_Click rereads the same
' file into a dictionary and overlays theme, language and server. It then checks the typed
' credentials and updates the Kullanicilar row named by ModuleGenel.AktifKullanici. Only after
' that does it rewrite the file, update AktifKullanici and ask AnaForm to apply the theme, so both
' early exits leave the file and the database unchanged.
Imports System.IO
Imports System.Data.SqlClient

Partial Public Class FrmAyarlar
    Inherits System.Windows.Forms.Form

    ' DB bağlantısı ModuleGenel.conStr'den okunuyor.

    ' FrmDashboard referansı
    Public Property AnaForm As FrmDashboard

    Public Sub New()
        Me.Text = "Program Ayarları"
        Me.Size = New Size(420, 320)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.BackColor = Color.WhiteSmoke

        ' The controls must exist before LoadAyarlar runs, because it writes into txtVeritabani
        ' and cmbTema.
        InitializeControls()
        LoadAyarlar()
    End Sub

    Private Sub InitializeControls()
        lblUser = New Label() With {.Text = "Kullanıcı Adı:", .Location = New Point(20, 20)}
        txtUser = New TextBox() With {.Location = New Point(150, 20), .Width = 200}

        lblPass = New Label() With {.Text = "Şifre:", .Location = New Point(20, 60)}
        txtPass = New TextBox() With {.Location = New Point(150, 60), .Width = 200, .PasswordChar = "*"c}

        ' Veritabanı label + textbox
        lblVeritabani = New Label() With {.Text = "Veritabanı Sunucu:", .Location = New Point(20, 100)}
        txtVeritabani = New TextBox() With {.Location = New Point(150, 100), .Width = 200}

        lblTema = New Label() With {.Text = "Tema:", .Location = New Point(20, 140)}
        cmbTema = New ComboBox() With {.Location = New Point(150, 140), .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' LoadAyarlar matches the stored THEME value against these exact strings through
        ' Items.Contains, which is case-sensitive, so renaming an item makes old stored values
        ' fall back to the first entry.
        cmbTema.Items.AddRange(New Object() {"Light", "Dark", "Blue", "Gray"})

        btnKaydet = New Button() With {
            .Text = "Kaydet",
            .Location = New Point(70, 220),
            .Size = New Size(100, 35),
            .BackColor = Color.SteelBlue,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        btnIptal = New Button() With {
            .Text = "İptal",
            .Location = New Point(210, 220),
            .Size = New Size(100, 35),
            .BackColor = Color.Gray,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }

        AddHandler btnKaydet.Click, AddressOf btnKaydet_Click
        AddHandler btnIptal.Click, Sub() Me.Close()

        Me.Controls.AddRange(New Control() {
            lblUser, txtUser,
            lblPass, txtPass,
            lblVeritabani, txtVeritabani,
            lblTema, cmbTema,
            btnKaydet, btnIptal
        })
    End Sub

    ' -----------------------
    ' Ayarları yükle
    ' -----------------------
    Private Sub LoadAyarlar()
        ' With no file, the boxes stay empty and no theme is selected; saving then defaults the
        ' theme to Light and the server to localhost.
        If File.Exists(ModuleGenel.SettingsFile) Then
            Dim lines() As String = File.ReadAllLines(ModuleGenel.SettingsFile)
            For Each line As String In lines
                ' Only lines with exactly one '=' are used; 'DBSERVER=a=b' splits into three parts
                ' and is skipped. Keys are compared in upper case and values are taken as written.
                Dim parts() As String = line.Split("="c)
                If parts.Length = 2 Then
                    Select Case parts(0).ToUpper
                        Case "LANG"
                            ' LANG goes straight into ModuleLanguage.CurrentLang rather than into
                            ' a control, so just opening this dialog can change the current
                            ' language.
                            ModuleLanguage.CurrentLang = parts(1)
                        Case "DBSERVER"
                            txtVeritabani.Text = parts(1)
                        Case "THEME"
                            If cmbTema.Items.Contains(parts(1)) Then
                                cmbTema.SelectedItem = parts(1)
                            Else
                                ' An unknown stored value such as 'Purple' selects index 0, which
                                ' is Light.
                                cmbTema.SelectedIndex = 0
                            End If
                    End Select
                End If
            Next
        End If
    End Sub

    ' -----------------------
    ' Kaydet
    ' -----------------------
    Private Sub btnKaydet_Click(sender As Object, e As EventArgs)
        ' Tema dosyası güncelle
        Dim selectedTheme As String = If(cmbTema.SelectedItem IsNot Nothing, cmbTema.SelectedItem.ToString, "Light")
        ' Mevcut ayarlar dosyasını al
        Dim settingsDict As New Dictionary(Of String, String)
        ' The file is reread here, so keys this form does not edit are carried into the rewrite.
        ' Lines that do not split into exactly two parts are dropped from the rewritten file.
        If File.Exists(ModuleGenel.SettingsFile) Then
            Dim lines() As String = File.ReadAllLines(ModuleGenel.SettingsFile)
            For Each line In lines
                Dim parts() As String = line.Split("="c)
                If parts.Length = 2 Then
                    settingsDict(parts(0).ToUpper) = parts(1)
                End If
            Next
        End If

        ' Güncellemek istediğimiz değerleri ekle
        settingsDict("THEME") = selectedTheme
        ' An existing LANG entry wins over ModuleLanguage.CurrentLang, so saving here never
        ' changes a stored language.
        settingsDict("LANG") = If(settingsDict.ContainsKey("LANG"), settingsDict("LANG"), ModuleLanguage.CurrentLang)

        ' Varsa textbox'taki DBSERVER değerini kullan, yoksa mevcut ayardan koru
        Dim dbServerValue As String = txtVeritabani.Text.Trim
        ' If the box is empty, the stored server is kept, and if there is none, localhost is used.
        ' If the box has text, the trimmed text replaces the stored value.
        If String.IsNullOrEmpty(dbServerValue) AndAlso settingsDict.ContainsKey("DBSERVER") Then
            dbServerValue = settingsDict("DBSERVER")
        ElseIf String.IsNullOrEmpty(dbServerValue) Then
            dbServerValue = "localhost"
        End If
        settingsDict("DBSERVER") = dbServerValue

        ' Kullanıcı güncelle - DB'de mevcut kulanıcıyı bul, adı varsa değiştir
        ' Kullanıcı adı değişirse, yeni ad DB'de kayıtlı mı diye kontrol edilir

        Dim currentUser As String = ModuleGenel.AktifKullanici
        Dim uName As String = txtUser.Text.Trim
        Dim uPass As String = txtPass.Text.Trim

        ' LoadAyarlar does not fill these boxes, so every save needs the credentials typed in.
        ' This check runs before anything is written.
        If String.IsNullOrEmpty(uName) OrElse String.IsNullOrEmpty(uPass) Then
            MessageBox.Show("Kullanıcı adı ve şifre boş olamaz.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using con As New SqlConnection(ModuleGenel.conStr)
            con.Open()

            ' Kullanıcı adı değiştirilmişse ve yeni ad DB'de kullanılıyorsa hata ver
            If currentUser <> uName Then
                ' The uniqueness check runs only when the name changes, so keeping the current
                ' name does not collide with its own row.
                Dim chk As New SqlCommand("SELECT COUNT(*) FROM Kullanicilar WHERE KullaniciAdi=@u", con)
                chk.Parameters.AddWithValue("@u", uName)
                Dim count As Integer = Convert.ToInt32(chk.ExecuteScalar())
                If count > 0 Then
                    MessageBox.Show("Bu kullanıcı adı zaten mevcut. Başka bir ad seçin.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
            End If

            ' Mevcut kullanıcıyı güncelle: yeni kullanıcı adı ve yeni şifre
            Dim cmd As New SqlCommand("
            UPDATE Kullanicilar
            SET KullaniciAdi = @newU, Sifre = @p, Aktif = 1
            WHERE KullaniciAdi = @oldU
        ", con)
            ' The row is found by the name held in AktifKullanici before this save. The stored
            ' password is whatever SifreOzeti returns for the typed text.
            cmd.Parameters.AddWithValue("@oldU", currentUser)
            cmd.Parameters.AddWithValue("@newU", uName)
            cmd.Parameters.AddWithValue("@p", SifreOzeti(uPass))
            cmd.ExecuteNonQuery()
        End Using

        ' Dosyaya yaz
        Dim newLines As New List(Of String)
        For Each kvp In settingsDict
            newLines.Add($"{kvp.Key}={kvp.Value}")
        Next
        ' The whole file is replaced, one KEY=value line per dictionary entry. This happens only
        ' after the database update, so a rejected user name leaves the file untouched.
        File.WriteAllLines(ModuleGenel.SettingsFile, newLines)

        ' AktifKullanici değişkenini güncelle
        ModuleGenel.AktifKullanici = uName
        ' Tema uygula
        AnaForm?.ApplyTema(selectedTheme)

        MessageBox.Show("Ayarlar ve kullanıcı bilgileri kaydedildi.", "Bilgi", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Me.Close()
    End Sub

End Class
