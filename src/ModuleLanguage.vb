Module ModuleLanguage

    ''' <summary>
    ''' GetText switches to English only for the exact value "EN", while L uses English for any
    ''' value other than "TR".
    ''' </summary>
    Public CurrentLang As String = "TR"

    ''' <summary>
    ''' Keys here are the same strings placed in control and column Tags; the dictionary compares
    ''' them case-sensitively, so a Tag must match a key exactly.
    ''' </summary>
    Private LangTR As New Dictionary(Of String, String) From {
        {"title_login", "Kullanıcı Girişi"},
        {"user", "Kullanıcı Adı"},
        {"pass", "Şifre"},
        {"btn_login", "Giriş"},
        {"btn_cancel", "İptal"},
        {"chk_remember", "Beni Hatırla"},
        {"msg_fill", "Lütfen tüm alanları doldurun."},
        {"msg_fail", "Kullanıcı adı veya şifre hatalı!"},
        {"lbl_info", "İlk kullanımda varsayılan kullanıcı ile giriş yapın." & vbCrLf & "Kullanıcı: admin  Şifre: 1234" & vbCrLf & "Güvenliğiniz için girişten sonra şifrenizi değiştiriniz."},
        {"title_dashboard", "Kontrol Paneli"},
        {"toplam_daire", "Toplam Daire"},
        {"borclu", "Borçlu Daire"},
        {"tahsilat", "Tahsilat"},
        {"toplam_borc", "Toplam Borç"},
        {"aidat_ekle", "Aidat Ekle"},
        {"tahsilat_yap", "Tahsilat Yap"},
        {"gider_gir", "Gider Gir"},
        {"rapor_al", "Rapor Al"},
        {"raporlar", "Raporlar"},
        {"ana_sayfa", "Ana Sayfa"},
        {"site", "Site"},
        {"apartman", "Apartman"},
        {"daireler", "Daireler"},
        {"aidatlar", "Aidatlar"},
        {"giderler", "Giderler"},
        {"ayarlar", "Ayarlar"},
        {"apartmanAdi", "Apartman Adı"},
        {"daireNo", "Daire No"},
        {"owner", "Malik"},
        {"son_odeme", "Son Ödeme"},
        {"lbl_conn", "Veritabanı Bağlantı String"},
        {"chk_remember_db", "Bağlantıyı hatırla"}
   }

    Private LangEN As New Dictionary(Of String, String) From {
        {"title_login", "User Login"},
        {"user", "Username"},
        {"pass", "Password"},
        {"btn_login", "Login"},
        {"btn_cancel", "Cancel"},
        {"chk_remember", "Remember me"},
        {"msg_fill", "Please fill all fields."},
        {"msg_fail", "Invalid username or password!"},
        {"lbl_info", "On first use, log in with the default account." & vbCrLf & "Username: admin  Password: 1234" & vbCrLf & "For security reasons, please change your password after login."},
        {"title_dashboard", "Dashboard"},
        {"toplam_daire", "Total Apartments"},
        {"borclu", "Debtors"},
        {"tahsilat", "Collected"},
        {"toplam_borc", "Total Debt"},
        {"aidat_ekle", "Add Fee"},
        {"tahsilat_yap", "Collect Payment"},
        {"gider_gir", "Add Expense"},
        {"rapor_al", "Generate Report"},
        {"ana_sayfa", "Home"},
        {"site", "Housing Complex"},
        {"apartman", "Apartment Building"},
        {"daireler", "Apartments"},
        {"aidatlar", "Fees"},
        {"giderler", "Expenses"},
        {"raporlar", "Reports"},
        {"ayarlar", "Settings"},
        {"apartmanAdi", "Apartment Name"},
        {"daireNo", "Apartment No"},
        {"owner", "Owner"},
        {"son_odeme", "Last Payment"},
        {"lbl_conn", "Database Connection String"},
        {"chk_remember_db", "Remember connection"}
    }

    ''' <summary>
    ''' The English table is searched only when English is active, then Turkish, then the key itself
    ''' is returned; with CurrentLang "EN" a key found only in LangTR yields the Turkish text, and
    ''' an unknown key such as "xyz" comes back as "xyz", so a missing entry shows on screen instead
    ''' of failing.
    ''' </summary>
    Public Function GetText(key As String) As String
        If CurrentLang = "EN" AndAlso LangEN.ContainsKey(key) Then Return LangEN(key)
        If LangTR.ContainsKey(key) Then Return LangTR(key)
        Return key
    End Function

    ' Kontrol + Children bulup çeviri yapılacak.
    Public Sub ApplyLanguageAuto(ByVal ctrls As Control.ControlCollection)
        ' Each tagged control gets GetText of its Tag before its children are walked, so passing a
        ' form's Controls translates the whole form in one call.
        For Each c As Control In ctrls
            ' Tag'de key varsa çevir
            If c.Tag IsNot Nothing Then
                Dim key = c.Tag.ToString()
                c.Text = GetText(key)
            End If
            ' Çocuk kontrol varsa -> recursive çağır
            If c.HasChildren Then ApplyLanguageAuto(c.Controls)
        Next
    End Sub

    ''' <summary>
    ''' Only header texts change and only for columns whose Tag is set; columns generated from a
    ''' DataSource start with no Tag, so tags must be assigned after binding and before this runs.
    ''' </summary>
    Public Sub ApplyLanguageToDGV(ByVal dgv As DataGridView)
        ' Kolon başlıklarında tag varsa değiştirsin
        For Each col As DataGridViewColumn In dgv.Columns
            If col.Tag IsNot Nothing Then
                col.HeaderText = GetText(col.Tag.ToString())
            End If
        Next
    End Sub


    ' Kod içinde doğrudan çevirmek isteyen olabilir
    Public Function L(key As String) As String
        ' Unlike GetText there is no cross-language fallback: with "TR" only LangTR is searched,
        ' with any other value only LangEN, and a miss returns the key, so under "EN" a key
        ' present only in LangTR comes back raw.
        Return If(CurrentLang = "TR", If(LangTR.ContainsKey(key), LangTR(key), key),
                  If(LangEN.ContainsKey(key), LangEN(key), key))
    End Function
End Module
