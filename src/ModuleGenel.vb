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
