Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.ServiceProcess

Public Class FrmSQLSetup

    Public Sub New()
        ' The constructor lays out and wires every control itself, so the handlers below run only
        ' through these AddHandler calls; the label, bar and buttons are already created where
        ' they are declared as fields.
        Me.Text = "SQL Kurulum"
        Me.Size = New Size(520, 260)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False

        ' Status label
        lblStatus.Text = "Hazır"
        lblStatus.Location = New Point(20, 20)
        lblStatus.Size = New Size(460, 25)
        lblStatus.Font = New Font("Segoe UI", 10)
        Me.Controls.Add(lblStatus)

        ' Progress bar
        progressBarSetup.Location = New Point(20, 55)
        progressBarSetup.Size = New Size(460, 22)
        progressBarSetup.Minimum = 0
        ' The bar runs 0 to 100, and every SetProgress call in this class passes a value inside
        ' that range, so no call goes past it.
        progressBarSetup.Maximum = 100
        Me.Controls.Add(progressBarSetup)

        ' Butonlar
        btnCheckSQL.Text = "SQL Kontrol Et"
        btnCheckSQL.Location = New Point(20, 100)
        btnCheckSQL.Size = New Size(140, 40)
        AddHandler btnCheckSQL.Click, AddressOf btnCheckSQL_Click
        Me.Controls.Add(btnCheckSQL)

        btnInstallSQL.Text = "SQL Kur"
        btnInstallSQL.Location = New Point(190, 100)
        btnInstallSQL.Size = New Size(140, 40)
        AddHandler btnInstallSQL.Click, AddressOf btnInstallSQL_Click
        Me.Controls.Add(btnInstallSQL)

        btnCreateDB.Text = "DB Oluştur"
        btnCreateDB.Location = New Point(360, 100)
        btnCreateDB.Size = New Size(140, 40)
        AddHandler btnCreateDB.Click, AddressOf btnCreateDB_Click
        Me.Controls.Add(btnCreateDB)
    End Sub

    ' Çalışan SQL Server örneğini bul ve sunucu adını döndür
    Private Function FindRunningSqlInstance() As String
        ' Returns the first running service whose name starts with MSSQL, in whatever order
        ' GetServices lists them, turned into a local server name; if none matches, the result is
        ' Nothing.
        Dim controllers = ServiceController.GetServices()
        For Each sc In controllers
            If sc.ServiceName.StartsWith("MSSQL") AndAlso sc.Status = ServiceControllerStatus.Running Then
                ' Örnek: MSSQLSERVER (default) veya MSSQL$INSTANCE
                If sc.ServiceName.ToUpper() = "MSSQLSERVER" Then
                    Return "." ' default instance
                ElseIf sc.ServiceName.ToUpper().StartsWith("MSSQL$") Then
                    ' Substring(6) drops the six characters of MSSQL$, so MSSQL$SQLEXPRESS gives
                    ' .\SQLEXPRESS.
                    Return ".\" & sc.ServiceName.Substring(6) ' MSSQL$EXPRESS => .\EXPRESS
                End If
            End If
        Next
        Return Nothing
    End Function

    ' SQL varlık kontrol
    Private Function CheckSQLInstalled() As Boolean
        ' Tries each installed default or named instance in turn and keeps the first one that
        ' accepts a Windows-authenticated connection to master; its connection string is stored in
        ' conStr, which CreateDatabaseAndTables and CheckDatabaseExists then read.
        Dim controllers = ServiceController.GetServices()
        For Each sc In controllers
            If sc.ServiceName.StartsWith("MSSQL$") OrElse sc.ServiceName = "MSSQLSERVER" Then
                Dim sqlInstance = If(sc.ServiceName = "MSSQLSERVER", "", sc.ServiceName.Replace("MSSQL$", ""))
                ' For MSSQL$SQLEXPRESS this builds
                ' Server=localhost\SQLEXPRESS;Database=master;Trusted_Connection=True;, while the
                ' default instance gives Server=localhost with no suffix.
                Dim testCon = $"Server=localhost{If(sqlInstance = "", "", "\" & sqlInstance)};Database=master;Trusted_Connection=True;"
                Try
                    Using con As New SqlConnection(testCon)
                        con.Open()
                        ' conStr is set only when the Open succeeds, so a failed probe never
                        ' replaces the value left by an earlier probe.
                        conStr = testCon
                        Return True
                    End Using
                Catch ex As Exception
                    ' bağlantı başarısız
                End Try
            End If
        Next
        ' A service that exists but refuses the connection is skipped in silence; False here means
        ' no instance could be opened, not that none is installed.
        Return False
    End Function

    ' DB ve tablo oluştur; kullanıcı üzerine yazmayı reddederse False döner
    Private Function CreateDatabaseAndTables() As Boolean
        Dim dbName As String = "ZenleRioDB"
        SetProgress(5, "Veritabanı kontrol ediliyor...")

        ' Master connection string'i hazırla
        Dim masterConnStr As String
        ' Any Database= value in conStr is swapped for master whatever its case; for example,
        ' Database=Foo becomes Database=master. A string without one gets the setting added at the
        ' end instead.
        If conStr.ToLower().Contains("database=") Then
            masterConnStr = System.Text.RegularExpressions.Regex.Replace(conStr, "Database=[^;]*", "Database=master", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Else
            masterConnStr = conStr & ";Database=master"
        End If

        ' Veritabanı var mı kontrol et
        Dim dbExists As Boolean = CheckDatabaseExists(dbName)

        ' When the database already exists and the user answers Yes, nothing is dropped or
        ' recreated here; control goes straight on to the missing-table step.
        If dbExists Then
            ' Veritabanı varsa, kullanıcıya sor
            Dim result = MessageBox.Show($"{dbName} veritabanı zaten mevcut. Üzerine yazmak mevcut verileri silebilir. Devam etmek istiyor musunuz?", "Veritabanı Zaten Var", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If result = DialogResult.No Then
                SetProgress(0, "Kurulum iptal edildi.")
                Return False
            End If
        Else
            ' Veritabanı yoksa, yeni oluştur
            Dim mdfPath As String = Path.Combine(Application.StartupPath, dbName & ".mdf")
            Dim ldfPath As String = Path.Combine(Application.StartupPath, dbName & "_log.ldf")

            Using con As New SqlConnection(masterConnStr)
                con.Open()
                Try
                    If File.Exists(mdfPath) Then
                        ' Single quotes in the path are doubled to fit inside the T-SQL string
                        ' literal, so a folder named It's is written as It''s.
                        Dim createCmd = $"CREATE DATABASE [{dbName}] ON (FILENAME='{mdfPath.Replace("'", "''")}')"
                        ' The log file is named only if it is on disk; otherwise the statement
                        ' attaches the data file alone.
                        If File.Exists(ldfPath) Then
                            createCmd &= $", (FILENAME='{ldfPath.Replace("'", "''")}')"
                        End If
                        createCmd &= " FOR ATTACH"
                        Using cmd As New SqlCommand(createCmd, con)
                            cmd.ExecuteNonQuery()
                        End Using
                        SetProgress(15, "Veritabanı attach edildi.")
                    Else
                        Using cmd As New SqlCommand($"CREATE DATABASE [{dbName}]", con)
                            cmd.ExecuteNonQuery()
                        End Using
                        SetProgress(15, "Yeni veritabanı oluşturuldu.")
                    End If
                Catch ex As Exception
                    ' Eğer attach başarısız olursa, normal oluştur
                    Using cmd As New SqlCommand($"CREATE DATABASE [{dbName}]", con)
                        cmd.ExecuteNonQuery()
                    End Using
                    SetProgress(15, "Yeni veritabanı oluşturuldu (attach başarısız).")
                End Try
            End Using
        End If

        ' Tablolar için eksik olanları oluştur
        SetProgress(25, "Tablolar kontrol ediliyor ve eksik olanlar oluşturuluyor...")
        Dim dbConnStr As String
        ' The same replacement as above, now pointing at the application database;
        ' Server=localhost\SQLEXPRESS;Database=master;Trusted_Connection=True; becomes the same
        ' string with Database=ZenleRioDB.
        If conStr.ToLower().Contains("database=") Then
            dbConnStr = System.Text.RegularExpressions.Regex.Replace(conStr, "Database=[^;]*", $"Database={dbName}", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Else
            dbConnStr = conStr & $";Database={dbName}"
        End If

        Using con As New SqlConnection(dbConnStr)
            con.Open()
            ' The whole schema goes to the server as one batch, and each CREATE sits behind an
            ' OBJECT_ID check, so running it again creates only tables that are missing and never
            ' changes the columns of tables that already exist.
            Dim tableCmds As New System.Text.StringBuilder()
            tableCmds.AppendLine("IF OBJECT_ID('Site','U') IS NULL BEGIN")
            tableCmds.AppendLine("CREATE TABLE Site(")
            tableCmds.AppendLine("SiteID INT IDENTITY(1,1) PRIMARY KEY,")
            tableCmds.AppendLine("SiteAdi NVARCHAR(100) NOT NULL,")
            tableCmds.AppendLine("Adres NVARCHAR(200) NULL)")
            tableCmds.AppendLine("END")
            tableCmds.AppendLine("IF OBJECT_ID('Apartman','U') IS NULL BEGIN")
            tableCmds.AppendLine("CREATE TABLE Apartman(")
            tableCmds.AppendLine("ApartmanID INT IDENTITY(1,1) PRIMARY KEY,")
            tableCmds.AppendLine("SiteID INT NULL,")
            tableCmds.AppendLine("ApartmanAdi NVARCHAR(100) NOT NULL,")
            tableCmds.AppendLine("Adres NVARCHAR(250) NULL)")
            tableCmds.AppendLine("END")

            ' The foreign key is looked up by name and added only after both Site and Apartman are
            ' certain to exist, which is why this statement comes after both CREATE blocks.
            tableCmds.AppendLine("IF NOT EXISTS (SELECT 1 FROM sys.foreign_keys WHERE name='FK_Apartman_Site')")
            tableCmds.AppendLine("ALTER TABLE Apartman ADD CONSTRAINT FK_Apartman_Site")
            tableCmds.AppendLine("FOREIGN KEY (SiteID) REFERENCES Site(SiteID)")
            tableCmds.AppendLine("IF OBJECT_ID('Daireler','U') IS NULL BEGIN")
            tableCmds.AppendLine("CREATE TABLE Daireler(")
            tableCmds.AppendLine("DaireNo INT NOT NULL,")
            tableCmds.AppendLine("ApartmanID INT NOT NULL,")
            tableCmds.AppendLine("Malik NVARCHAR(50) NULL,")
            tableCmds.AppendLine("Borc DECIMAL(18,2) NULL,")
            tableCmds.AppendLine("SonOdeme DATE NULL,")
            tableCmds.AppendLine("Kat NVARCHAR(50) NULL,")
            tableCmds.AppendLine("Blok NVARCHAR(10) NULL,")
            ' A flat is keyed by its number together with its building, so two buildings can each
            ' have a flat numbered 1, but one building cannot have it twice.
            tableCmds.AppendLine("CONSTRAINT PK_Daireler PRIMARY KEY (DaireNo, ApartmanID))")
            tableCmds.AppendLine("END")
            tableCmds.AppendLine("IF OBJECT_ID('Aidatlar','U') IS NULL BEGIN")
            tableCmds.AppendLine("CREATE TABLE Aidatlar(")
            tableCmds.AppendLine("AidatID INT IDENTITY(1,1) PRIMARY KEY,")
            tableCmds.AppendLine("DaireNo INT NOT NULL,")
            tableCmds.AppendLine("ApartmanID INT NULL,")
            tableCmds.AppendLine("Tutar DECIMAL(18,2) NOT NULL,")
            tableCmds.AppendLine("Tarih DATE NOT NULL)")
            tableCmds.AppendLine("END")
            tableCmds.AppendLine("IF OBJECT_ID('Tahsilatlar','U') IS NULL BEGIN")
            tableCmds.AppendLine("CREATE TABLE Tahsilatlar(")
            tableCmds.AppendLine("ID INT IDENTITY(1,1) PRIMARY KEY,")
            tableCmds.AppendLine("DaireNo INT NULL,")
            tableCmds.AppendLine("ApartmanID INT NULL,")
            tableCmds.AppendLine("Tutar DECIMAL(18,2) NULL,")
            tableCmds.AppendLine("Tarih DATE NULL)")
            tableCmds.AppendLine("END")
            tableCmds.AppendLine("IF OBJECT_ID('Giderler','U') IS NULL BEGIN")
            tableCmds.AppendLine("CREATE TABLE Giderler(")
            tableCmds.AppendLine("GiderID INT IDENTITY(1,1) PRIMARY KEY,")
            tableCmds.AppendLine("Aciklama NVARCHAR(200) NOT NULL,")
            tableCmds.AppendLine("Tutar DECIMAL(18,2) NOT NULL,")
            tableCmds.AppendLine("Tarih DATE NOT NULL)")
            tableCmds.AppendLine("END")
            tableCmds.AppendLine("IF OBJECT_ID('Kullanicilar','U') IS NULL BEGIN")
            tableCmds.AppendLine("CREATE TABLE Kullanicilar(")
            tableCmds.AppendLine("KullaniciID INT IDENTITY(1,1) PRIMARY KEY,")
            tableCmds.AppendLine("KullaniciAdi NVARCHAR(50) NOT NULL,")
            tableCmds.AppendLine("Sifre NVARCHAR(100) NOT NULL,")
            tableCmds.AppendLine("AdSoyad NVARCHAR(100) NULL,")
            tableCmds.AppendLine("Yetki NVARCHAR(20) NOT NULL,")
            tableCmds.AppendLine("Aktif BIT NOT NULL,")
            tableCmds.AppendLine("KayitTarihi DATETIME NOT NULL)")
            tableCmds.AppendLine("END")

            Using cmd As New SqlCommand(tableCmds.ToString(), con)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        SetProgress(100, "Kurulum tamamlandı. Mevcut veriler korunmuştur veya eksik tablolar oluşturuldu.")
        Return True
    End Function

    ' Veritabanının var olup olmadığını kontrol et
    Private Function CheckDatabaseExists(dbName As String) As Boolean
        ' Any failure, such as a server that cannot be reached, gives False, and
        ' CreateDatabaseAndTables then takes the branch that creates or attaches the database.
        Try
            Dim masterConnStr As String
            If conStr.ToLower().Contains("database=") Then
                masterConnStr = System.Text.RegularExpressions.Regex.Replace(conStr, "Database=[^;]*", "Database=master", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Else
                masterConnStr = conStr & ";Database=master"
            End If

            Using con As New SqlConnection(masterConnStr)
                con.Open()

                ' The name is sent as a parameter rather than written into the SQL text.
                Using cmd As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name=@db", con)
                    cmd.Parameters.AddWithValue("@db", dbName)
                    Dim count = Convert.ToInt32(cmd.ExecuteScalar())
                    Return count > 0
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Progress helper
    Private Sub SetProgress(value As Integer, status As String)
        ' CreateDatabaseAndTables runs on a pool thread through Task.Run, so its calls land on the
        ' first branch and Invoke moves the update onto the UI thread; calls made from the UI
        ' thread set the values directly.
        If progressBarSetup.InvokeRequired Then
            progressBarSetup.Invoke(Sub()
                                        progressBarSetup.Value = value
                                        lblStatus.Text = status
                                    End Sub)
        Else
            progressBarSetup.Value = value
            lblStatus.Text = status
        End If
    End Sub

    ' SQL Server servisinin çalışıp çalışmadığını kontrol et
    Private Function IsSqlServiceRunning() As Boolean
        Try
            ' Only the instance named SQLEXPRESS is polled, matching the /INSTANCENAME given to
            ' the installer; a missing service throws, and that counts as not running.
            Dim sqlService As New System.ServiceProcess.ServiceController("MSSQL$SQLEXPRESS")
            Return sqlService.Status = ServiceProcess.ServiceControllerStatus.Running
        Catch
            Return False
        End Try
    End Function

    ' SQL Server kontrol et
    Private Async Sub btnCheckSQL_Click(sender As Object, e As EventArgs)
        ' All three buttons are disabled during the awaits so that no second click can start a
        ' parallel check.
        btnCheckSQL.Enabled = False
        btnInstallSQL.Enabled = False
        btnCreateDB.Enabled = False

        SetProgress(0, "SQL Server kontrol ediliyor...")
        ' The delay loop only animates the bar, showing 30, 60 and then 90 percent, before the
        ' real probe runs; the probe sets 100.
        For i = 1 To 3
            Await Task.Delay(300)
            SetProgress(i * 30, $"Kontrol ediliyor... {i * 30}%")
        Next

        If CheckSQLInstalled() Then
            SetProgress(100, "SQL Server yüklü.")
            ' Creating the database is allowed only after a successful probe, because that probe
            ' is what fills conStr.
            btnCreateDB.Enabled = True
        Else
            SetProgress(100, "SQL Server bulunamadı!")
            btnCreateDB.Enabled = False
        End If

        btnCheckSQL.Enabled = True
        btnInstallSQL.Enabled = True
    End Sub

    ' Yeni SQL Server kurulumu - Express indir ve kur
    Private Async Sub btnInstallSQL_Click(sender As Object, e As EventArgs)
        btnInstallSQL.Enabled = False
        btnCreateDB.Enabled = False
        btnCheckSQL.Enabled = False

        SetProgress(0, "SQL Server setup indiriliyor...")

        ' SQL Server Express indirme linki
        Dim downloadUrl As String = "https://go.microsoft.com/fwlink/?linkid=866658"

        ' The installer is saved under a fixed name in the temp folder, so a later run writes over
        ' the earlier download.
        Dim setupPath As String = Path.Combine(Path.GetTempPath(), "SQLServerSetup.exe")

        Try
            Using client As New WebClient()
                ' WebClient raises this event as the download moves forward; SetProgress updates the
                ' bar whichever thread raises it.
                AddHandler client.DownloadProgressChanged, AddressOf DownloadProgressChanged
                Await client.DownloadFileTaskAsync(New Uri(downloadUrl), setupPath)
            End Using
        Catch ex As WebException
            ' İndirilemedi (bağlantı yok vb.): hata gösterilir, butonlar yeniden açılır.
            SetProgress(0, "SQL Server setup indirilemedi!")
            MessageBox.Show("İndirme başarısız:" & vbCrLf & ex.Message, "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
            btnInstallSQL.Enabled = True
            btnCreateDB.Enabled = True
            btnCheckSQL.Enabled = True
            Return
        End Try

        SetProgress(100, "İndirme tamamlandı, kurulum başlatılıyor...")

        ' Kurulum dosyasını çalıştır
        Dim arguments = "/ACTION=Install /FEATURES=SQLEngine /INSTANCENAME=SQLEXPRESS /SQLSYSADMINACCOUNTS=BUILTIN\ADMINISTRATORS /IACCEPTSQLSERVERLICENSETERMS"

        ' The arguments install only the database engine as instance SQLEXPRESS, give sysadmin
        ' rights to the local Administrators group, and accept the licence terms, so the setup can
        ' run without further answers.
        Dim psi As New ProcessStartInfo() With {
            .FileName = setupPath,
            .Arguments = arguments,
            .UseShellExecute = True
        }

        ' Process.Start does not wait for the installer to finish; the loop below checks for
        ' completion by watching for the new service to reach Running, and stops when the
        ' installer has ended without it.
        Dim kurulum As Process = Process.Start(psi)

        SetProgress(0, "SQL Server kuruluyor... Lütfen bekleyin.")

        ' Kurulumun tamamlanmasını beklemek için servisin başlamasını kontrol et
        While Not IsSqlServiceRunning()
            ' Kurulum bitti ama servis çalışmıyor: başarısız, iptal edildi veya başka adla kuruldu.
            If kurulum IsNot Nothing AndAlso kurulum.HasExited AndAlso Not IsSqlServiceRunning() Then
                SetProgress(0, "SQL Server kurulamadı!")
                btnInstallSQL.Enabled = True
                btnCreateDB.Enabled = True
                btnCheckSQL.Enabled = True
                Return
            End If
            ' The service is polled every two seconds while the installer runs.
            Await Task.Delay(2000)
            SetProgress(50, "SQL Server başlatılıyor...")
        End While

        SetProgress(100, "Kurulum tamamlandı. Artık DB oluşturabilirsiniz.")
        ' The install button stays disabled after the installation; only checking and database
        ' creation are enabled again.
        btnCreateDB.Enabled = True
        btnCheckSQL.Enabled = True
    End Sub

    Private Sub DownloadProgressChanged(s As Object, ev As System.Net.DownloadProgressChangedEventArgs)
        ' ProgressPercentage runs from 0 to 100, which matches the bar's range set in the
        ' constructor.
        SetProgress(ev.ProgressPercentage, $"İndiriliyor... {ev.ProgressPercentage}%")
    End Sub

    ' DB oluştur ve tabloları oluştur
    Private Async Sub btnCreateDB_Click(sender As Object, e As EventArgs)
        ' SQL var mı kontrol et
        If Not CheckSQLInstalled() Then
            ' Running the probe again here also sets conStr before CreateDatabaseAndTables reads
            ' it, even if the check button was never pressed.
            MessageBox.Show("Önce SQL Server kurulmalı!")
            Return
        End If

        btnCreateDB.Enabled = False
        btnCheckSQL.Enabled = False
        btnInstallSQL.Enabled = False

        ' The database work runs off the UI thread so the form stays responsive, and its progress
        ' updates are sent back through SetProgress.
        Dim tamamlandi As Boolean = False
        Try
            tamamlandi = Await Task.Run(Function() CreateDatabaseAndTables())
        Catch ex As Exception
            SetProgress(0, "Kurulum başarısız!")
            MessageBox.Show("Veritabanı oluşturulamadı:" & vbCrLf & ex.Message, "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' İptal edildi veya hata oluştu: form açık kalır, butonlar yeniden açılır.
        If Not tamamlandi Then
            btnCreateDB.Enabled = True
            btnCheckSQL.Enabled = True
            btnInstallSQL.Enabled = True
            Return
        End If

        MessageBox.Show("Kurulum tamamlandı!")
        ' DialogResult is set to OK before the form closes, so a caller using ShowDialog gets OK
        ' only after this full run.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
