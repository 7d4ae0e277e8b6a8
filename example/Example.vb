' Copies every row of a table from a local Access file (DBtype 0) or dBase IV folder (DBtype 1) into
' the same table of the program's database, as a caller of BelteTorMod does.
' Arguments: the program's database name, the source path, DBtype, the table, the column types (0,1,0).
Module Example
    Sub Main(ByVal args() As String)
        currdb = args(0)
        If Not CheckExistence(currdb) Then
            Console.WriteLine("Not started: " + currdb + " is not in the program's folder.")
            Return
        End If
        If OpenDBcheck() Then
            Console.WriteLine("Not started: " + currdb + " is in use.")
            Return
        End If
        Dim types() As Integer = Array.ConvertAll(args(4).Split(","c), AddressOf Integer.Parse)
        Dim last As Integer = types.Length - 1
        Dim row(last) As String
        Dim reader As OleDbDataReader = Nothing
        Dim copied As Integer = 0
        OpenDBloc(args(1), DBc1, CInt(args(2)))
        DBc1.Open()
        OpenDB(DBc0)
        DBc0.Open()
        Dim cmd As New OleDbCommand()
        cmd.Connection = DBc0
        If SeleDB("SELECT * FROM " + args(3), DBc1, reader) Then
            While reader.Read()
                Prep_Row(row, reader, types, last)
                fill_row_table(cmd, row, "INSERT INTO " + args(3) + " VALUES (", types, last)
                copied += 1
            End While
        End If
        DBc0.Close()
        DBc1.Close()
        Console.WriteLine("Copied " + copied.ToString() + " rows.")
    End Sub
End Module
