Module ModuleGenel

    '-------------------------------------------------------------
    ' Ortak SQL bağlantı cümlesi ve ayar dosyası yolu
    ' Programı ilk açtığında burada tanımlı olacaklar
    '-------------------------------------------------------------

    Public conStr As String = ""          ' Giriş ekranında doldurulacak
    ''' <summary>
    ''' Resolved once, when the module is first used, so the settings file always sits in the folder
    ''' the executable started from, whatever the current working directory is.
    ''' </summary>
    Public ReadOnly SettingsFile As String = IO.Path.Combine(Application.StartupPath, "ayarlar.txt")
    Public AktifKullanici As String = ""   ' Giriş yapan kullanıcı adı burada tutulacak

    ' Şifreler tabloda düz metin değil, tuzlu PBKDF2 özeti olarak tutulur: "PBKDF2$tuz$özet".
    Public Function SifreOzeti(sifre As String) As String
        Using pbkdf2 As New Security.Cryptography.Rfc2898DeriveBytes(sifre, 16, 100000, Security.Cryptography.HashAlgorithmName.SHA256)
            Return "PBKDF2$" & Convert.ToBase64String(pbkdf2.Salt) & "$" & Convert.ToBase64String(pbkdf2.GetBytes(32))
        End Using
    End Function

    ' Girilen şifre kayıtlı özetle karşılaştırılır; özeti olmayan eski kayıt düz metin olarak karşılaştırılır.
    Public Function SifreDogru(sifre As String, kayitli As String) As Boolean
        Dim parca() As String = kayitli.Split("$"c)
        If parca.Length <> 3 OrElse parca(0) <> "PBKDF2" Then Return sifre = kayitli
        Using pbkdf2 As New Security.Cryptography.Rfc2898DeriveBytes(sifre, Convert.FromBase64String(parca(1)), 100000, Security.Cryptography.HashAlgorithmName.SHA256)
            Return Convert.ToBase64String(pbkdf2.GetBytes(32)) = parca(2)
        End Using
    End Function

    ' Kontrol koleksiyonu (Form.Controls veya Panel.Controls)
    ' parametre olarak gelir
    Public Sub ApplyLanguageAuto(ctrls As Control.ControlCollection)

        ' Every control with a non-Nothing Tag gets its Text replaced, and the recursion also
        ' reaches controls nested in panels or group boxes; a Tag that is not a known key ends up
        ' shown as its own text.
        For Each c As Control In ctrls
            '-----------------------------
            ' Kontrolün Tag değeri varsa -> metni çevir
            '-----------------------------
            If c.Tag IsNot Nothing Then
                Dim key As String = c.Tag.ToString()
                c.Text = ModuleLanguage.GetText(key)
            End If

            '-----------------------------
            ' Çocuk kontrol varsa -> recursive çağır
            '-----------------------------
            If c.HasChildren Then
                ApplyLanguageAuto(c.Controls)
            End If
        Next

    End Sub

End Module
