' The module's state is shared, so every test stays in this one class, which xunit runs in sequence.
' Each test starts with an empty program's database (on the stand-in, an empty file) in the program's folder.
Public Class BelteTorTests
    Implements IDisposable
    Private ReadOnly Db As String = Application.StartupPath + "/beltetor_test.mdb"

    ''' <summary>
    ''' Runs before each test, so every test gets its own empty file and sets currdb again, since
    ''' the module's state carries over from the test before.
    ''' </summary>
    Public Sub New()
        currdb = "beltetor_test.mdb"
        File.WriteAllBytes(Db, {})
    End Sub

    ''' <summary>
    ''' Both shared connections are closed before the delete, because an open connection keeps a
    ''' FileStream on the file.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DBc0.Close()
        DBc1.Close()
        File.Delete(Db)
    End Sub

    ' The rows of a table (t unless named) as Prep_Row gives them, the columns joined by "|".
    Private Function Rows(ByVal conn As OleDbConnection, ByVal types() As Integer, Optional ByVal table As String = "t") As List(Of String)
        Dim reader As OleDbDataReader = Nothing
        ' One row array is reused for every read; String.Join copies it into the list before
        ' Prep_Row overwrites it.
        Dim row(types.Length - 1) As String
        Dim found As New List(Of String)
        If SeleDB("SELECT * FROM " + table, conn, reader) Then
            While reader.Read()
                Prep_Row(row, reader, types, types.Length - 1)
                found.Add(String.Join("|", row))
            End While
        End If
        Return found
    End Function

    <Fact>
    Public Sub OpenDB_ClosesTheCallersConnectionAndPointsAtTheProgramsDatabase()
        OpenDB(DBc0)
        DBc0.Open()
        Dim held As OleDbConnection = DBc0
        ' A second OpenDB while DBc0 is open gives a new connection object, and OpenDBcheck then
        ' reports False, so the old one no longer holds the file.
        OpenDB(DBc0)
        Assert.NotSame(held, DBc0)
        Assert.False(OpenDBcheck())
        DBc0.Open()
        Call New OleDbCommand("CREATE TABLE t (n NUMERIC)", DBc0).ExecuteNonQuery()
        ' The empty file gains bytes only when a table is written, which shows that DBc0 points at
        ' Db.
        Assert.NotEqual(0L, New FileInfo(Db).Length)
    End Sub

    <Fact>
    Public Sub OpenDBcheck_IsTrueWhileTheDatabaseIsHeldOpenOrMissing()
        OpenDB(DBc0)
        DBc0.Open()
        Assert.True(OpenDBcheck())
        DBc0.Close()
        Assert.False(OpenDBcheck())
        ' A missing database also counts as in use, and checking for it does not create it.
        File.Delete(Db)
        Assert.True(OpenDBcheck())
        Assert.False(File.Exists(Db))
    End Sub

    <Fact>
    Public Sub CopiesTheRowsOfAnAccessSourceIntoTheProgramsDatabase()
        ' GetTempFileName creates an empty file, which the open needs because a missing file
        ' throws.
        Dim source As String = Path.GetTempFileName()
        Dim types() As Integer = {0, 1}
        Dim row(1) As String
        Dim reader As OleDbDataReader = Nothing
        OpenDBloc(source, DBc1, 0)
        DBc1.Open()
        Dim cmd As New OleDbCommand("CREATE TABLE t (n NUMERIC, s TEXT)", DBc1)
        cmd.ExecuteNonQuery()
        ' SeleDB is False for a table with no rows.
        Assert.False(SeleDB("SELECT * FROM t", DBc1, reader))
        fill_row_table(cmd, {"1.5", "l''uno"}, "INSERT INTO t VALUES (", types, 1)
        ' Empty values in both columns come back as empty strings, giving the row "|".
        fill_row_table(cmd, {"", ""}, "INSERT INTO t VALUES (", types, 1)
        OpenDB(DBc0)
        DBc0.Open()
        Dim target As New OleDbCommand("CREATE TABLE t (n NUMERIC, s TEXT)", DBc0)
        target.ExecuteNonQuery()
        Assert.True(SeleDB("SELECT * FROM t", DBc1, reader))
        While reader.Read()
            Prep_Row(row, reader, types, 1)
            fill_row_table(target, row, "INSERT INTO t VALUES (", types, 1)
        End While
        Assert.Equal({"1.5|l''uno", "|"}, Rows(DBc0, types))
        DBc1.Close()
        File.Delete(source)
    End Sub

    <Fact>
    Public Sub OpenDBloc_ReadsTheTablesOfADBaseFolder()
        ' The backslash works on either OS because the connection turns it into "/".
        OpenDBloc(AppDomain.CurrentDomain.BaseDirectory + "\dbase", DBc1, 1)
        DBc1.Open()
        Assert.Equal({"l''uno|12.5", "due|"}, Rows(DBc1, {1, 0}, "items"))
    End Sub

    <Fact>
    Public Sub CheckIdentity_WantsTheCodeAtCharacters13To18OfANameInTheProgramsFolder()
        ' The name has 12 letters before "code42", so characters 13 to 18 are the code; the third
        ' case fails only because the folder differs.
        Assert.True(CheckIdentity(Application.StartupPath + "\ABCDEFGHIJKLcode42.mdb", "code42"))
        Assert.False(CheckIdentity(Application.StartupPath + "\ABCDEFGHIJKLcode42.mdb", "code43"))
        Assert.False(CheckIdentity("C:\other\ABCDEFGHIJKLcode42.mdb", "code42"))
    End Sub

    <Fact>
    Public Sub CheckExistence_LooksForTheTextAmongTheMdbFilesOfTheProgramsFolder()
        Assert.True(CheckExistence("beltetor_test"))
        Assert.False(CheckExistence("beltetor_absent"))
    End Sub

    <Fact>
    Public Sub TextRules()
        Assert.Equal("l''uno", due_apo("l'uno"))
        Assert.Equal("a''b''c''", due_apo("a'b'c'"))
        Assert.Equal("''''''", due_apo("'''"))
        Assert.Equal("abc", due_apo("abc"))
        ' Only the first comma becomes a point: "1,5,6" gives "1.5,6".
        Assert.Equal("1234.56", una_vir("1234,56"))
        Assert.Equal("1.5,6", una_vir("1,5,6"))
        Assert.Equal("12", una_vir("12"))
        ' The 1-based position of the last backslash, or 0 when there is none: in "C:\a\b.mdb" it
        ' is at position 5.
        Assert.Equal(5, last_slash("C:\a\b.mdb"))
        Assert.Equal(0, last_slash("b.mdb"))
    End Sub
End Class
