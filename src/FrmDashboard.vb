' Builds the main window entirely in code and fills it from the SQL Server database behind conStr.
' The constructor lays out the menu, four summary boxes and a read-only grid of flats in debt,
' then translates the controls by their Tag keys. OnLoad applies the saved theme and runs both
' queries. Each menu button goes through EkranAc, which shows its screen modally and then reruns
' the same two queries.
Imports System.IO
Imports System.Data.SqlClient

''' <summary>
''' Girişten sonra açılan ana pencere: özet kutuları, borçlu daire listesi ve diğer ekranları açan
''' menü düğmeleri. Açılan bir ekran kapanınca özet ve liste yeniden okunur; bu pencere kapanınca
''' program biter.
''' </summary>
Public Class FrmDashboard
    Inherits Form

    ''' <summary>
    ''' Controls are built before the language pass so that it finds their Tag keys; the title is
    ''' then taken from the translations, so the fixed text set below is replaced.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        Me.Text = "Kontrol Paneli"
        Me.Size = New Size(1000, 600)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke
        Me.Font = New Font("Segoe UI", 10)

        InitializeControls()
        ModuleLanguage.ApplyLanguageAuto(Me.Controls)
        Me.Text = GetText("title_dashboard")
    End Sub

    '===============================
    '    ARAYÜZ BİLEŞENLERİ
    '===============================
    Private Sub InitializeControls()
        ' Başlık
        lblBaslik = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 50,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .BackColor = Color.SteelBlue,
            .ForeColor = Color.White,
            .Tag = "title_dashboard"
        }

        ' Sol menü: her düğme kendi ekranını açar
        pnlMenu = New FlowLayoutPanel() With {
            .Dock = DockStyle.Left,
            .Width = 190,
            .FlowDirection = FlowDirection.TopDown,
            .Padding = New Padding(10),
            .BackColor = Color.SteelBlue
        }
        ' Each lambda creates its form only when the button is clicked, so every click gets a
        ' fresh instance, which EkranAc disposes after it closes.
        MenuDugmesi("apartman", Sub() EkranAc(New FrmApartman()))
        MenuDugmesi("daireler", Sub() EkranAc(New FrmDaireler()))
        MenuDugmesi("aidatlar", Sub() EkranAc(New FrmAidat()))
        ' FrmTahsilatEkle açık listeyi FrmTahsilat.LoadTahsilatlar() ile yenilediği için liste
        ' varsayılan örneği ile açılır.
        MenuDugmesi("tahsilat", Sub() EkranAc(FrmTahsilat))
        MenuDugmesi("aidat_ekle", Sub() EkranAc(New FrmAidatEkle()))
        MenuDugmesi("tahsilat_yap", Sub() EkranAc(New FrmTahsilatEkle()))
        MenuDugmesi("gider_gir", Sub() EkranAc(New FrmGiderGir()))
        MenuDugmesi("ayarlar", Sub() EkranAc(New FrmAyarlar() With {.AnaForm = Me}))

        ' Özet kutuları
        pnlOzet = New FlowLayoutPanel() With {
            .Location = New Point(210, 65),
            .Size = New Size(760, 110)
        }
        ' The boxes appear left to right in the order of these calls, and each call returns the
        ' value label that the summary query writes into.
        lblToplamDaire = OzetKutusu("toplam_daire")
        lblBorcluDaire = OzetKutusu("borclu")
        lblTahsilat = OzetKutusu("tahsilat")
        lblToplamBorc = OzetKutusu("toplam_borc")

        ' Borçlu daireler
        dgvBorclular = New DataGridView() With {
            .Location = New Point(210, 185),
            .Size = New Size(760, 360),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .BackgroundColor = Color.White
        }

        ' Docking runs from the last control in the collection to the first, so the title, added
        ' last, spans the top and the menu docks left below it; the summary panel and grid sit at
        ' fixed points clear of both.
        Me.Controls.AddRange(New Control() {dgvBorclular, pnlOzet, pnlMenu, lblBaslik})
    End Sub

    Private Sub MenuDugmesi(key As String, ac As Action)
        Dim btn As New Button() With {
            .Size = New Size(165, 40),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.White,
            .ForeColor = Color.SteelBlue,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Text = key,
            .Tag = key
        }
        AddHandler btn.Click, Sub() ac()
        pnlMenu.Controls.Add(btn)
    End Sub

    ' Başlığı Tag ile çevrilen bir kutu ekler ve değerin yazılacağı etiketi döndürür
    Private Function OzetKutusu(key As String) As Label
        Dim kutu As New Panel() With {.Size = New Size(180, 100), .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
        kutu.Controls.Add(New Label() With {.Dock = DockStyle.Top, .Height = 35, .Text = key, .Tag = key,
                                            .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.DimGray})
        Dim deger As New Label() With {.Dock = DockStyle.Fill, .Text = "0", .TextAlign = ContentAlignment.MiddleCenter,
                                       .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.SteelBlue}
        kutu.Controls.Add(deger)
        ' Brought to the front so it is docked last and fills only the space under the 35-pixel
        ' heading; left behind, it would be docked first, take the whole box and lie under the
        ' heading.
        deger.BringToFront()
        pnlOzet.Controls.Add(kutu)
        Return deger
    End Function

    '===============================
    '    EVENTLER
    '===============================
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ApplyTema(AyarlardanTema())
        GuncelleOzetKutular()
        GuncelleBorcluListe()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' Giriş ekranı yalnızca gizlendiği için program burada sonlandırılır.
        Application.Exit()
    End Sub

    ' Ekranı modal açar; kapanınca bırakılır, özet ve borçlu listesi güncellenir
    Private Sub EkranAc(frm As Form)
        ' ShowDialog blocks until the screen closes and does not dispose a modal form, hence the
        ' explicit Dispose; the two refreshes then pick up anything the screen changed.
        frm.ShowDialog(Me)
        frm.Dispose()
        GuncelleOzetKutular()
        GuncelleBorcluListe()
    End Sub

    ' FrmAyarlar'ın ModuleGenel.SettingsFile içine kaydettiği THEME değeri
    Private Function AyarlardanTema() As String
        ' Lines are read as KEY=VALUE and the first one starting with THEME= wins, so THEME=Dark
        ' gives Dark; the match is case-sensitive, and a missing file or line gives Light, which
        ' ApplyTema treats as its default colours.
        If File.Exists(ModuleGenel.SettingsFile) Then
            For Each line In File.ReadAllLines(ModuleGenel.SettingsFile)
                If line.StartsWith("THEME=") Then Return line.Substring(6)
            Next
        End If
        Return "Light"
    End Function

    '===============================
    '    VERİ
    '===============================
    Public Sub GuncelleOzetKutular()
        Using con As New SqlConnection(conStr)
            con.Open()
            ' One row of four scalar subqueries; ISNULL turns the NULL that SUM gives over an
            ' empty table into 0, since Convert.ToDecimal would throw on DBNull, while COUNT
            ' already gives 0.
            Dim cmd As New SqlCommand("
                SELECT
                    (SELECT COUNT(*) FROM Daireler),
                    (SELECT COUNT(*) FROM Daireler WHERE Borc > 0),
                    ISNULL((SELECT SUM(Tutar) FROM Tahsilatlar), 0),
                    ISNULL((SELECT SUM(Borc) FROM Daireler), 0)", con)
            Using r = cmd.ExecuteReader()
                r.Read()
                lblToplamDaire.Text = Convert.ToInt32(r(0)).ToString()
                lblBorcluDaire.Text = Convert.ToInt32(r(1)).ToString()
                lblTahsilat.Text = Convert.ToDecimal(r(2)).ToString("N2")
                lblToplamBorc.Text = Convert.ToDecimal(r(3)).ToString("N2")
            End Using
        End Using
    End Sub

    Public Sub GuncelleBorcluListe()
        Using con As New SqlConnection(conStr)
            con.Open()
            Dim cmd As New SqlCommand("
                SELECT a.ApartmanAdi, d.DaireNo, d.Malik, d.Borc, d.SonOdeme
                FROM Daireler d
                INNER JOIN Apartman a ON d.ApartmanID = a.ApartmanID
                WHERE d.Borc > 0
                ORDER BY d.Borc DESC", con)
            ' The grid builds its columns from the SELECT names, so the name lookups below depend
            ' on them; a renamed column gives no match and a NullReferenceException on its Tag.
            Dim dt As New DataTable()
            dt.Load(cmd.ExecuteReader())
            dgvBorclular.DataSource = dt
        End Using

        ' Kolonlar bağlamadan sonra oluştuğu için Tag'ler burada verilir
        dgvBorclular.Columns("ApartmanAdi").Tag = "apartmanAdi"
        dgvBorclular.Columns("DaireNo").Tag = "daireNo"
        dgvBorclular.Columns("Malik").Tag = "owner"
        dgvBorclular.Columns("Borc").Tag = "toplam_borc"
        dgvBorclular.Columns("SonOdeme").Tag = "son_odeme"
        dgvBorclular.Columns("Borc").DefaultCellStyle.Format = "N2"
        dgvBorclular.Columns("SonOdeme").DefaultCellStyle.Format = "dd.MM.yyyy"
        ModuleLanguage.ApplyLanguageToDGV(dgvBorclular)
    End Sub

    '===============================
    '    TEMA
    '===============================
    Public Sub ApplyTema(tema As String)
        ' Only the form, title, menu and summary panel change colour; the buttons and summary
        ' boxes keep their white backgrounds. Any name other than Dark, Blue or Gray, including
        ' Light, gives the constructor's colours.
        Dim arka, menu, yazi As Color
        Select Case tema
            Case "Dark"
                arka = Color.FromArgb(45, 45, 48) : menu = Color.FromArgb(30, 30, 30) : yazi = Color.White
            Case "Blue"
                arka = Color.AliceBlue : menu = Color.Navy : yazi = Color.Navy
            Case "Gray"
                arka = Color.Gainsboro : menu = Color.DimGray : yazi = Color.Black
            Case Else
                arka = Color.WhiteSmoke : menu = Color.SteelBlue : yazi = Color.Black
        End Select

        Me.BackColor = arka
        Me.ForeColor = yazi
        lblBaslik.BackColor = menu
        pnlMenu.BackColor = menu
        pnlOzet.BackColor = arka
    End Sub

End Class
