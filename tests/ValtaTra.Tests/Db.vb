''' <summary>Reads and writes the test database directly, to set up and check what the forms did.</summary>
Public Module Db

    ''' <summary>
    ''' Local SQL Express instance with Windows sign-in; DatabaseFixture copies this same string
    ''' into the program's conStr, so the tests and the forms work on one database.
    ''' </summary>
    Public Const ConnectionString As String = "Server=.\SQLEXPRESS;Database=ZenleRioDB;Integrated Security=True"

    Public Function Scalar(sql As String, ParamArray args As Object()) As Object
        Using con As New SqlConnection(ConnectionString)
            con.Open()
            Using cmd = Command(sql, con, args)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the number of rows affected; each call uses its own connection, so no transaction
    ''' spans two calls.
    ''' </summary>
    Public Function Exec(sql As String, ParamArray args As Object()) As Integer
        Using con As New SqlConnection(ConnectionString)
            con.Open()
            Using cmd = Command(sql, con, args)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>Parameters are @p0, @p1, ... in order.</summary>
    Private Function Command(sql As String, con As SqlConnection, args As Object()) As SqlCommand
        Dim cmd As New SqlCommand(sql, con)
        For i = 0 To args.Length - 1
            ' AddWithValue takes the SQL type from the .NET value, so a Decimal debt is sent as a
            ' decimal and an Integer as an int.
            cmd.Parameters.AddWithValue("@p" & i, args(i))
        Next
        Return cmd
    End Function

    ''' <summary>Empties every table, leaves the user admin / 1234, and returns the ID of a new building.</summary>
    Public Function FreshBuilding(name As String) As Integer
        For Each table In {"Aidatlar", "Tahsilatlar", "Giderler", "Daireler", "Apartman", "Site"}
            Exec("DELETE FROM " & table)
        Next
        ' Kullanicilar is emptied apart from the loop so that exactly one user, admin, can be put
        ' back on the next line.
        Exec("DELETE FROM Kullanicilar")
        ' The password goes in as plain '1234'; the settings test expects the first login to
        ' replace it with a hash.
        Exec("INSERT INTO Kullanicilar (KullaniciAdi, Sifre, Yetki, Aktif, KayitTarihi) VALUES ('admin', '1234', 'Admin', 1, GETDATE())")
        Exec("INSERT INTO Apartman (ApartmanAdi) VALUES (@p0)", name)
        ' The ID is read back by name, which is unambiguous because every Apartman row was deleted
        ' just above.
        Return CInt(Scalar("SELECT ApartmanID FROM Apartman WHERE ApartmanAdi = @p0", name))
    End Function

    Public Sub AddFlat(buildingId As Integer, no As Integer, owner As String, Optional debt As Decimal = 0)
        ' The argument order differs from the column order: no binds to @p0 and buildingId to @p1.
        Exec("INSERT INTO Daireler (DaireNo, ApartmanID, Malik, Borc) VALUES (@p0, @p1, @p2, @p3)", no, buildingId, owner, debt)
    End Sub

End Module

''' <summary>
''' Every test class marked Collection("Server") shares one DatabaseFixture, built once before the
''' first of them runs, and xUnit runs the tests of one collection one after another.
''' </summary>
<CollectionDefinition("Server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class

''' <summary>Creates ZenleRioDB once through the setup's own "DB Oluştur" and points the program at it.</summary>
Public Class DatabaseFixture
    Public Sub New()
        Dim setup As ValtaTra.FrmSQLSetup = Nothing
        ' Drive runs the setup on the UI thread and answers its single modal message with OK.
        Dim texts = Drive(Sub()
                              setup = New ValtaTra.FrmSQLSetup()
                              setup.Show()
                              ClickOn(setup, "btnCreateDB")
                          End Sub, Ok)
        Assert.Equal({"Kurulum tamamlandı!"}, texts)
        OnUi(Sub() setup.Dispose())
        ' Sets the program's own shared connection string, so every form opened later connects to
        ' the database just created.
        Shared_("ModuleGenel", "conStr") = Db.ConnectionString
    End Sub
End Class
