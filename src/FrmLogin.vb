' Runs the startup login. It restores saved preferences from a key=value text file in the user's
' application-data folder, checks that a SQL Server instance appears to be installed, and
' authenticates the typed user against the Kullanicilar table before opening the dashboard. The
' constructor builds the controls, then loads settings, then fills the fields, so LoadSettings
' must run before the remembered values are read. Settings are written when the language changes
' and after a successful login. The remembered password is stored encrypted for the current
' Windows user.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports Microsoft.Win32

Public Class FrmLogin

    ''' <summary>
    ''' The path points to a subfolder of the roaming application-data folder that may not exist
    ''' yet. FrmLogin_Load and SaveSettings both create the folder before it is needed.
    ''' </summary>
    Private SettingsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZenleRio", "ayarlar.txt")

    ''' <summary>
    ''' These fields hold what LoadSettings read until the constructor copies it into the controls,
    ''' and what SaveSettings writes after a login. An empty string means nothing was saved.
    ''' </summary>
    Private RememberMe As Boolean = False
    Private RememberDB As Boolean = False

    Private SavedUser As String = ""
    Private SavedPass As String = ""
    Private SavedConnStr As String = ""


    Public Sub New()
        InitializeComponent()

        Me.Text = "Login"
        Me.Size = New Size(380, 430)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.BackColor = Color.WhiteSmoke

        InitializeControls()
        LoadSettings()

        ' Index 0 is Turkish and 1 English, matching the item order in InitializeControls. Setting
        ' the index raises SelectedIndexChanged, so ChangeLanguage runs and rewrites the settings
        ' file with the values just loaded.
        cmbLang.SelectedIndex = If(CurrentLang = "EN", 1, 0)

        chkRemember.Checked = RememberMe
        ' Checking this box raises CheckedChanged, which runs ToggleDBControls and collapses the
        ' connection-string row.
        chkRememberDB.Checked = RememberDB


        If RememberMe Then
            txtUser.Text = SavedUser
            txtPass.Text = SavedPass
        End If

        ' The remembered string is shown only when both the flag and the value are present.
        ' Otherwise the local SQLEXPRESS default with Windows authentication is filled in.
        If RememberDB AndAlso SavedConnStr <> "" Then
            txtConnStr.Text = SavedConnStr
        Else
            txtConnStr.Text = "Server=.\SQLEXPRESS;Database=ZenleRioDB;Integrated Security=True"
        End If


        ApplyLanguage()
    End Sub

    Private Sub FrmLogin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim dir As String = Path.GetDirectoryName(SettingsFile)
        If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)

        ' The constructor has already loaded the settings, so they decide conStr here.
        ' btnLogin_Click replaces it again from the text box.
        conStr = If(RememberDB AndAlso SavedConnStr <> "", SavedConnStr, txtConnStr.Text.Trim())

        ' If the user declines setup, the form closes and returns before the info label is
        ' refreshed. If setup is accepted, the setup dialog runs modally and loading continues
        ' without checking again.
        If Not IsSQLServerInstalled() Then
            If MessageBox.Show("SQL Server bulunamadı. Kurulum yapmak ister misiniz?",
                               "SQL Server Bulunamadı",
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Warning) = DialogResult.Yes Then
                Using sqlSetup As New FrmSQLSetup
                    sqlSetup.ShowDialog()
                End Using
            Else
                MessageBox.Show("Program SQL Server olmadan çalışamaz.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.Close()
                Return
            End If
        End If

        UpdateAdminInfoLabel()
    End Sub

    ''' <summary>
    ''' Looks for a service named MSSQLSERVER (default instance) or MSSQL$name (named instance). If
    ''' enumeration throws or finds neither, the registry check decides.
    ''' </summary>
    Public Function IsSQLServerInstalled() As Boolean
        Try
            Dim services = ServiceController.GetServices()
            For Each sc In services
                If sc.ServiceName.Equals("MSSQLSERVER", StringComparison.OrdinalIgnoreCase) OrElse
                   sc.ServiceName.StartsWith("MSSQL$", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Catch ex As Exception
        End Try

        Return IsSQLServerInstalled_RegistryBackup()
    End Function

    Public Function IsSQLServerInstalled_RegistryBackup() As Boolean
        ' Both registry views are tried, so an instance registered in either the 64-bit or the
        ' 32-bit part of the registry is found whatever the bitness of this process.
        Dim views As RegistryView() = {RegistryView.Registry64, RegistryView.Registry32}
        For Each rv In views
            Try
                Using baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, rv)
                    Using sqlKey = baseKey.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server")
                        If sqlKey IsNot Nothing Then
                            ' A missing InstalledInstances value gives Nothing and falls through
                            ' to Instance Names\SQL, whose value count is the number of registered
                            ' instance names. A value of another type fails the cast, and the
                            ' Catch moves on to the next view.
                            Dim instances = CType(sqlKey.GetValue("InstalledInstances"), String())
                            If instances IsNot Nothing AndAlso instances.Length > 0 Then
                                Return True
                            End If
                            Using instanceKey = sqlKey.OpenSubKey("Instance Names\SQL")
                                If instanceKey IsNot Nothing AndAlso instanceKey.ValueCount > 0 Then
                                    Return True
                                End If
                            End Using
                        End If
                    End Using
                End Using
            Catch
                Continue For
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' The Tag strings match keys passed to L, as lblBilgi shows. The Top values here must equal
    ''' the visible branch of ToggleDBControls, which restores them.
    ''' </summary>
    Private Sub InitializeControls()
        lblTitle = New Label() With {.Dock = DockStyle.Top, .Height = 50, .Text = "LOGIN",
                                     .TextAlign = ContentAlignment.MiddleCenter,
                                     .Font = New Font("Segoe UI", 14, FontStyle.Bold),
                                     .BackColor = Color.SteelBlue, .ForeColor = Color.White,
                                     .Tag = "title_login"}

        lblUser = New Label() With {.Location = New Point(30, 70), .Text = "Kullanıcı", .Tag = "user"}
        txtUser = New TextBox() With {.Location = New Point(140, 70), .Width = 200}

        lblPass = New Label() With {.Location = New Point(30, 110), .Text = "Şifre", .Tag = "pass"}
        txtPass = New TextBox() With {.Location = New Point(140, 110), .Width = 200, .PasswordChar = "*"c}

        lblConn = New Label() With {.Location = New Point(30, 150), .Text = "Veritabanı Bağlantı String", .AutoSize = True, .Tag = "lbl_conn"}
        txtConnStr = New TextBox() With {.Location = New Point(30, 170), .Size = New Size(310, 25),
                                         .Font = New Font("Consolas", 9), .Multiline = False}

        chkRememberDB = New CheckBox() With {.Location = New Point(30, 200), .Text = "Bağlantıyı hatırla",
                                             .AutoSize = True, .Tag = "chk_remember_db"}

        cmbLang = New ComboBox() With {.Location = New Point(140, 230), .Width = 200,
                                       .DropDownStyle = ComboBoxStyle.DropDownList, .Tag = "cmb_lang"}
        cmbLang.Items.AddRange({"Türkçe", "English"})

        chkRemember = New CheckBox() With {.Location = New Point(140, 260), .Text = "Beni hatırla", .AutoSize = True, .Tag = "chk_remember"}

        lblBilgi = New Label() With {.Location = New Point(30, 290), .Size = New Size(310, 60),
                                     .TextAlign = ContentAlignment.MiddleCenter, .Text = L("lbl_info"),
                                     .Tag = "lbl_info"}

        btnLogin = New Button() With {.Location = New Point(70, 350), .Size = New Size(100, 35),
                                      .Text = "Giriş", .BackColor = Color.SeaGreen, .ForeColor = Color.White,
                                      .Tag = "btn_login"}

        btnCancel = New Button() With {.Location = New Point(190, 350), .Size = New Size(100, 35),
                                       .Text = "Çıkış", .BackColor = Color.Firebrick, .ForeColor = Color.White,
                                       .Tag = "btn_cancel"}

        AddHandler btnLogin.Click, AddressOf btnLogin_Click
        ' Cancel ends the whole application, not just this form.
        AddHandler btnCancel.Click, Sub() Application.Exit()
        AddHandler cmbLang.SelectedIndexChanged, AddressOf ChangeLanguage
        ' Every keystroke in either field re-evaluates which info text to show.
        AddHandler txtUser.TextChanged, Sub() UpdateAdminInfoLabel()
        AddHandler txtPass.TextChanged, Sub() UpdateAdminInfoLabel()

        AddHandler chkRememberDB.CheckedChanged, AddressOf ToggleDBControls


        Me.Controls.AddRange({lblTitle, lblUser, txtUser, lblPass, txtPass,
                              lblConn, txtConnStr, chkRememberDB,
                              cmbLang, chkRemember, lblBilgi, btnLogin, btnCancel})
    End Sub

    Private Sub UpdateAdminInfoLabel()
        If (txtUser.Text.Trim() = "" AndAlso txtPass.Text.Trim() = "") OrElse
       (txtUser.Text.Trim().ToLower() = "admin" AndAlso txtPass.Text.Trim() = "1234") Then
            lblBilgi.Text = L("lbl_info")
            lblBilgi.BackColor = Color.AliceBlue
            lblBilgi.BorderStyle = BorderStyle.FixedSingle
            lblBilgi.ForeColor = Color.Black
        Else
            lblBilgi.Text = "© " & DateTime.Now.Year & " Rensavia Yazılım"
            lblBilgi.BackColor = Color.Transparent
            lblBilgi.BorderStyle = BorderStyle.None
            lblBilgi.ForeColor = Color.DimGray
        End If
    End Sub

    ''' <summary>
    ''' Hides the connection-string row when the connection is remembered and pulls the controls
    ''' below it up. For example, cmbLang moves from 230 to 145, the buttons from 350 to 285, and
    ''' the form shrinks from 430 to 370. LoadSettings calls it with Nothing arguments, so it must
    ''' not use sender or e.
    ''' </summary>
    Private Sub ToggleDBControls(sender As Object, e As EventArgs)

        Dim visible As Boolean = Not chkRememberDB.Checked

        lblConn.Visible = visible
        txtConnStr.Visible = visible

        If visible Then

            cmbLang.Top = 230
            chkRemember.Top = 260
            lblBilgi.Top = 290
            btnLogin.Top = 350
            btnCancel.Top = 350

            Me.Height = 430
        Else
            cmbLang.Top = 145
            chkRemember.Top = 175
            lblBilgi.Top = 220
            btnLogin.Top = 285
            btnCancel.Top = 285

            Me.Height = 370
        End If
    End Sub


    Private Sub btnLogin_Click(sender As Object, e As EventArgs)
        If txtUser.Text.Trim() = "" OrElse txtPass.Text.Trim() = "" Then
            MessageBox.Show("Kullanıcı adı ve şifre boş olamaz")
            Exit Sub
        End If

        ' The text box is read even when hidden. It then holds the remembered string the
        ' constructor put there.
        conStr = txtConnStr.Text.Trim()

        Try
            Using con As New SqlConnection(conStr)
                con.Open()

                ' Runs before the credential check, so a first login as admin/1234 works when no
                ' admin row exists yet. An existing admin row is never touched.
                Dim cmdUsers As New SqlCommand("IF NOT EXISTS(SELECT 1 FROM Kullanicilar WHERE KullaniciAdi='admin')
                 INSERT INTO Kullanicilar (KullaniciAdi, Sifre, Yetki, Aktif, KayitTarihi)
                 VALUES ('admin',@p,'Admin',1,GETDATE())", con)
                cmdUsers.Parameters.AddWithValue("@p", SifreOzeti("1234"))
                cmdUsers.ExecuteNonQuery()

                Dim cmdLoginCheck As New SqlCommand("SELECT Sifre FROM Kullanicilar 
                 WHERE KullaniciAdi=@u AND Aktif=1", con)
                cmdLoginCheck.Parameters.AddWithValue("@u", txtUser.Text.Trim())
                Dim result As Integer = 0
                Dim duzMetin As Boolean = False
                ' SifreDogru checks every active row with this user name, and result counts the
                ' matches. Any count above zero means success.
                Using rdr = cmdLoginCheck.ExecuteReader()
                    While rdr.Read()
                        If SifreDogru(txtPass.Text.Trim(), rdr("Sifre").ToString()) Then
                            result += 1
                            duzMetin = duzMetin OrElse rdr("Sifre").ToString() = txtPass.Text.Trim()
                        End If
                    End While
                End Using
                ' Düz metin kalmış eski şifre ilk doğru girişte özetiyle değiştirilir.
                If duzMetin Then
                    ' The Sifre=@p condition limits the update to rows that still hold the typed
                    ' password as stored text. Rows already converted are left unchanged.
                    Dim cmdOzet As New SqlCommand("UPDATE Kullanicilar SET Sifre=@h WHERE KullaniciAdi=@u AND Sifre=@p", con)
                    cmdOzet.Parameters.AddWithValue("@h", SifreOzeti(txtPass.Text.Trim()))
                    cmdOzet.Parameters.AddWithValue("@u", txtUser.Text.Trim())
                    cmdOzet.Parameters.AddWithValue("@p", txtPass.Text.Trim())
                    cmdOzet.ExecuteNonQuery()
                End If
                ' A failed login exits here with the form still open and the settings file
                ' unchanged.
                If result = 0 Then
                    MessageBox.Show("Giriş başarısız! Kullanıcı adı veya şifre hatalı." & vbCrLf &
                            "Lütfen bilgilerinizi kontrol edin veya sistem yöneticisine başvurun.",
                            "Login Hatası", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
            End Using

        Catch ex As SqlException
            ' Errors from opening the connection or from any of the commands land here. The method
            ' exits before saving or opening the dashboard.
            MessageBox.Show("Veritabanına bağlanırken bir hata oluştu:" & vbCrLf & ex.Message &
                        vbCrLf & vbCrLf &
                        "Olası sebepler:" & vbCrLf &
                        "- Server adı hatalı veya erişilemiyor" & vbCrLf &
                        "- SQL Server çalışmıyor" & vbCrLf &
                        "- Kullanıcı adı/şifre hatalı (Integrated Security kullanılmıyorsa)" & vbCrLf &
                        "- Firewall veya ağ engeli var",
                        "Veritabanı Bağlantı Hatası",
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub

        Catch ex As Exception
            MessageBox.Show("Beklenmeyen bir hata oluştu:" & vbCrLf & ex.Message,
                        "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' Settings are stored only after a successful login. With a box unchecked, its saved
        ' values are replaced by empty strings, so the file no longer keeps them.
        RememberMe = chkRemember.Checked
        RememberDB = chkRememberDB.Checked

        SavedUser = If(RememberMe, txtUser.Text.Trim(), "")
        SavedPass = If(RememberMe, txtPass.Text.Trim(), "")
        SavedConnStr = If(RememberDB, txtConnStr.Text.Trim(), "")

        SaveSettings()

        ' AktifKullanici takes the trimmed user name. The login form is hidden rather than closed
        ' once the dashboard is shown.
        AktifKullanici = txtUser.Text.Trim()
        Dim frm As New FrmDashboard()
        frm.Show()
        Me.Hide()
    End Sub


    Private Sub ChangeLanguage(sender As Object, e As EventArgs)
        ' Index 0 maps to TR and any other index to EN. The choice is saved immediately, whether
        ' or not a login follows.
        CurrentLang = If(cmbLang.SelectedIndex = 0, "TR", "EN")
        ApplyLanguage()
        SaveSettings()
    End Sub

    Private Sub ApplyLanguage()
        ModuleLanguage.ApplyLanguageAuto(Me.Controls)
        UpdateAdminInfoLabel()
    End Sub

    ''' <summary>
    ''' Each line is matched by prefix, and the Substring offset is the prefix length. For example,
    ''' "REMEMBER_DB=1" gives Substring(12) = "1". "REMEMBER_DB=" does not start with "REMEMBER=",
    ''' so the two keys never collide. A later duplicate line overwrites an earlier one, unknown
    ''' lines are ignored, and a missing file leaves every default.
    ''' </summary>
    Private Sub LoadSettings()
        If File.Exists(SettingsFile) Then
            For Each line In File.ReadAllLines(SettingsFile)
                If line.StartsWith("LANG=") Then CurrentLang = line.Substring(5)
                If line.StartsWith("REMEMBER=") Then RememberMe = (line.Substring(9) = "1")
                If line.StartsWith("USERNAME=") Then SavedUser = line.Substring(9)
                If line.StartsWith("PASSWORD=") Then SavedPass = UnprotectSetting(line.Substring(9))
                If line.StartsWith("DBSERVER=") Then SavedConnStr = line.Substring(9)
                If line.StartsWith("REMEMBER_DB=") Then RememberDB = (line.Substring(12) = "1")
            Next
            ' The checkbox has not been set from RememberDB yet, so this call lays out the full
            ' form. The collapsed layout comes later from CheckedChanged in the constructor.
            ToggleDBControls(Nothing, Nothing)
            UpdateAdminInfoLabel()
        End If
    End Sub

    ''' <summary>
    ''' Reads the existing file and rewrites the six known keys in place, appending any that are
    ''' missing, so unrelated lines survive. Errors are shown in a message box instead of being
    ''' thrown.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            Dim dir As String = Path.GetDirectoryName(SettingsFile)
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)

            Dim lines As New List(Of String)
            If File.Exists(SettingsFile) Then
                lines.AddRange(File.ReadAllLines(SettingsFile))
            End If

            lines = UpdateOrAddLine(lines, "LANG", CurrentLang)
            lines = UpdateOrAddLine(lines, "REMEMBER", If(RememberMe, "1", "0"))
            lines = UpdateOrAddLine(lines, "USERNAME", SavedUser)
            lines = UpdateOrAddLine(lines, "PASSWORD", ProtectSetting(SavedPass))
            lines = UpdateOrAddLine(lines, "DBSERVER", SavedConnStr)
            lines = UpdateOrAddLine(lines, "REMEMBER_DB", If(RememberDB, "1", "0"))

            File.WriteAllLines(SettingsFile, lines)

        Catch ex As Exception
            MessageBox.Show("Ayarlar kaydedilirken bir hata oluştu: " & ex.Message, "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Only the first line starting with key= is replaced. The list is changed in place and also
    ''' returned. For example, {"LANG=TR"} with LANG/EN becomes {"LANG=EN"}, and a list without LANG
    ''' gets "LANG=EN" appended.
    ''' </summary>
    Private Function UpdateOrAddLine(lines As List(Of String), key As String, value As String) As List(Of String)
        Dim found As Boolean = False
        For i As Integer = 0 To lines.Count - 1
            If lines(i).StartsWith(key & "=") Then
                lines(i) = key & "=" & value
                found = True
                Exit For
            End If
        Next
        If Not found Then lines.Add(key & "=" & value)
        Return lines
    End Function

    ''' <summary>
    ''' Encrypts with DPAPI in CurrentUser scope, tying the result to the current Windows user.
    ''' Base64 keeps it on one text line. An empty password is stored as an empty value.
    ''' </summary>
    Private Shared Function ProtectSetting(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Dim data As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(value), Nothing, DataProtectionScope.CurrentUser)
        Return Convert.ToBase64String(data)
    End Function

    ''' <summary>
    ''' Text that is not valid Base64, or that fails to decrypt, comes back unchanged. A plain value
    ''' in the file is therefore used as is, and another user's ciphertext comes back as its Base64
    ''' text.
    ''' </summary>
    Private Shared Function UnprotectSetting(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Try
            Dim data As Byte() = ProtectedData.Unprotect(Convert.FromBase64String(value), Nothing, DataProtectionScope.CurrentUser)
            Return Encoding.UTF8.GetString(data)
        Catch ex As FormatException
            Return value
        Catch ex As CryptographicException
            Return value
        End Try
    End Function

End Class
