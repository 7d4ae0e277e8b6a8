' Stand-in for System.Data.OleDb and the Jet OLE DB provider, compiled into BelteTor where the OS is
' not Windows: Mono's OleDbConnection throws in its constructor and Jet is a Windows DLL. It holds only
' the members that BelteTor and its callers use, and hands the work on to Mono.Data.Sqlite.
' An Access data source is a file kept as a SQLite database; a dBase IV data source is a folder whose
' NAME.dbf files are read into an in-memory SQLite database as the tables NAME.
' The password is neither kept nor checked. An exclusive open (Mode=Share Deny Read) holds the file
' with FileShare.None, which Mono enforces between the connections of one process only.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Public Property ConnectionString As String
        Friend Db As SqliteConnection
        Friend Lock As FileStream

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                If Db Is Nothing Then Return ConnectionState.Closed
                Return Db.State
            End Get
        End Property

        Public Sub Open()
            Dim source As String = Part("data source").Replace("\"c, "/"c)
            If Part("extended properties").ToUpper().StartsWith("DBASE") Then
                Db = New SqliteConnection("Data Source=:memory:")
                Db.Open()
                For Each file As String In Directory.GetFiles(source, "*.dbf")
                    ReadDbf(file)
                Next
            Else
                ' A missing file throws here, so SQLite never creates one.
                If Part("mode").Contains("Share Deny Read") Then
                    Lock = New FileStream(source, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                Else
                    Lock = New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                End If
                Db = New SqliteConnection("Data Source=" + source)
                Db.Open()
            End If
        End Sub

        Public Sub Close()
            If Db IsNot Nothing Then Db.Close()
            If Lock IsNot Nothing Then Lock.Dispose()
            Lock = Nothing
        End Sub

        Private Function Part(ByVal key As String) As String
            For Each pair As String In ConnectionString.Split(";"c)
                Dim i As Integer = pair.IndexOf("="c)
                If i > 0 AndAlso String.Equals(pair.Substring(0, i).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return pair.Substring(i + 1).Trim()
            Next
            Return ""
        End Function

        ' dBase IV: a 32-byte header (record count at 4, header length at 8, record length at 10),
        ' 32-byte field descriptors (name, type at 11, length at 16) up to 0x0D, then fixed-length
        ' records led by a deletion flag, "*" for a deleted record.
        Private Sub ReadDbf(ByVal file As String)
            Dim data() As Byte = IO.File.ReadAllBytes(file)
            Dim text As Encoding = Encoding.GetEncoding(1252)
            Dim columns As New List(Of String), marks As New List(Of String), lengths As New List(Of Integer)
            Dim at As Integer = 32
            While data(at) <> &HD
                columns.Add("[" + text.GetString(data, at, 11).Split(ChrW(0))(0) + "] " + If(data(at + 11) = AscW("N"c), "NUMERIC", "TEXT"))
                marks.Add("?")
                lengths.Add(data(at + 16))
                at += 32
            End While
            Dim table As String = "[" + Path.GetFileNameWithoutExtension(file) + "]"
            Dim cmd As New SqliteCommand("CREATE TABLE " + table + " (" + String.Join(",", columns) + ")", Db)
            cmd.ExecuteNonQuery()
            cmd.CommandText = "INSERT INTO " + table + " VALUES (" + String.Join(",", marks) + ")"
            Dim start As Integer = BitConverter.ToUInt16(data, 8), size As Integer = BitConverter.ToUInt16(data, 10)
            For record As Integer = 0 To BitConverter.ToInt32(data, 4) - 1
                at = start + record * size
                If data(at) = AscW("*"c) Then Continue For
                at += 1
                cmd.Parameters.Clear()
                For Each length As Integer In lengths
                    Dim value As String = text.GetString(data, at, length).Trim()
                    cmd.Parameters.AddWithValue(Nothing, If(value = "", DBNull.Value, CObj(value)))
                    at += length
                Next
                cmd.ExecuteNonQuery()
            Next
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            ' As in Jet, a new password needs an exclusive open; it is not kept.
            If CommandText.StartsWith("ALTER DATABASE PASSWORD", StringComparison.OrdinalIgnoreCase) Then
                If Connection.Lock Is Nothing OrElse Not Connection.Lock.CanWrite Then Throw New InvalidOperationException("The database is not open exclusively.")
                Return 0
            End If
            Return New SqliteCommand(CommandText, Connection.Db).ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(New SqliteCommand(CommandText, Connection.Db).ExecuteReader())
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Reader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            Me.Reader = reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Function GetValue(ByVal ordinal As Integer) As Object
            Return Reader.GetValue(ordinal)
        End Function

        Public Sub Close()
            Reader.Close()
        End Sub
    End Class
End Namespace
