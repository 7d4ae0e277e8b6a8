' Builds Jet OLEDB connection strings from the module's database name, password and paths, and
' hands a new connection back through a ByRef parameter after closing the caller's old one.
' Callers then run a query with SeleDB, copy a reader row into strings with Prep_Row, and write
' those strings back with fill_row_table. Prep_Row reformats decimals and doubles apostrophes
' through una_vir and due_apo. mypath and myconn are shared state that every open or check call
' overwrites. The remaining helpers test database file paths against the program folder.
Imports System.Data.OleDb
Imports System.IO
Public Class BelteTor
End Class
Public Module BelteTorMod
    ''' <summary>
    ''' Database file name relative to Application.StartupPath; it must be set before OpenDB or
    ''' OpenDBcheck is called.
    ''' </summary>
    Public currdb As String
    Public DBc0 As New System.Data.OleDb.OleDbConnection
    Public DBc1 As New System.Data.OleDb.OleDbConnection
    Public DBc2 As New System.Data.OleDb.OleDbConnection
    Public DBc3 As New System.Data.OleDb.OleDbConnection
    ''' <summary>
    ''' mypath and myconn hold the last data source fragment and the last full connection string
    ''' that were built.
    ''' </summary>
    Public mypath As String
    Public myconn As String
    ''' <summary>
    ''' Appended to the Access connection strings and used as both the old and the new value in
    ''' checkpass.
    ''' </summary>
    Public mypass As String = "DB_PASSWORD_PLACEHOLDER"
    '
    ' DBTYPE->Scelgo il tipo di DB da aprire Access e Dbase IV
    '
    ' NB-> Qualora si aprisse il db dalla posizione di beltetor/Supervisor/ il path sarebbe errato in quanto andrebbe impostato il path relativo
    ' data source=..\..\db\dbname.mdb MA IN ESECUZIONE O SE APPLICATO SU UN .EXE dovrebbe essere come path assoluto quindi  data source=d:\BelteTor\db\dbname.mdb
    ' Il path corrisponde alla posizione in cui è stato messo il db (quindi probabilmento anche il software)
    ' importante che ci sia l'overload per il db locale
    Public Sub OpenDB(ByRef moc As OleDbConnection)
        Dim ex As Exception

        ' Errors while closing the old connection are ignored, so a new connection is still built.
        Try
            If Not moc Is Nothing Then
                If moc.State <> ConnectionState.Closed Then moc.Close()
            End If

        Catch
        End Try
        ' With StartupPath C:\App and currdb "x.mdb", this gives "data source=C:\App\x.mdb;".
        mypath = "data source=" + Application.StartupPath + "\" + currdb + ";"

        myconn = "Provider=Microsoft.Jet.OLEDB.4.0;"
        myconn += mypath
        myconn += "Jet OLEDB:Database Password=" + mypass + ";"
        Try
            ' The connection is only constructed, not opened; the caller must call Open on the
            ' object it receives through ByRef.
            moc = New System.Data.OleDb.OleDbConnection(myconn)
        Catch ex
            MsgBox(ex)
        End Try
    End Sub
    ''' <summary>
    ''' myfile is a full path. DBtype 0 adds the Access password, 1 adds the dBASE IV property, and
    ''' any other value adds neither.
    ''' </summary>
    Public Sub OpenDBloc(ByVal myfile As String, ByRef moc As OleDbConnection, ByVal DBtype As Integer)
        Dim ex As Exception

        Try
            If Not moc Is Nothing Then
                If moc.State <> ConnectionState.Closed Then moc.Close()
            End If

        Catch
        End Try

        mypath = "data source=" + myfile + ";"

        myconn = "Provider=Microsoft.Jet.OLEDB.4.0;"
        myconn += mypath
        If DBtype = 0 Then myconn += "Jet OLEDB:Database Password=" + mypass + ";"
        If DBtype = 1 Then myconn += "Extended Properties= dBASE IV;"

        Try
            moc = New System.Data.OleDb.OleDbConnection(myconn)
        Catch ex
            MsgBox(ex)
        End Try
    End Sub
    Public Function OpenDBcheck() As Boolean
        mypath = "data source=" + Application.StartupPath + "\" + currdb + ";"

        myconn = "Provider=Microsoft.Jet.OLEDB.4.0;"
        myconn += mypath
        myconn += "Jet OLEDB:Database Password=" + mypass + ";"
        ' The mode asks for sharing to be denied to other readers and writers, so the open below
        ' needs the file to itself.
        myconn += "Mode=Share Deny Read|Share Deny Write;"
        Return checkpass(myconn)
    End Function
    ''' <summary>
    ''' Returns False when the open and the statement both succeed, and True only when either one
    ''' throws.
    ''' </summary>
    Public Function checkpass(ByVal localconn As String) As Boolean
        Dim mycon As New System.Data.OleDb.OleDbConnection
        Dim mycomm As System.Data.OleDb.OleDbCommand
        Dim ex As Exception
        Dim isopen As Boolean = False
        Try
            mycon.ConnectionString = localconn
            mycon.Open()
            mycomm = New System.Data.OleDb.OleDbCommand
            mycomm.Connection = mycon
            ' The password is set to its current value, so a successful run leaves the file's
            ' password unchanged.
            mycomm.CommandText = "ALTER DATABASE PASSWORD [" + mypass + "] [" + mypass + "]"
            mycomm.ExecuteNonQuery()
            mycon.Close()
        Catch ex
            mycon.Close()
            isopen = True
        End Try

        Return isopen

    End Function
    ''' <summary>
    ''' On success the reader stays open and belongs to the caller, who must close it before running
    ''' another command on mycon.
    ''' </summary>
    Public Function SeleDB(ByVal mysql As String, ByRef mycon As OleDbConnection, ByRef myor As System.Data.OleDb.OleDbDataReader) As Boolean
        Dim mycomm As System.Data.OleDb.OleDbCommand
        Dim myread As System.Data.OleDb.OleDbDataReader
        Dim myOK As Boolean = False

        mycomm = New System.Data.OleDb.OleDbCommand(mysql, mycon)
        myread = mycomm.ExecuteReader

        ' When there are no rows, the reader is closed, myor is left unchanged and False is
        ' returned. mycon must already be open.
        If myread.HasRows Then
            myor = myread
            myOK = True
        Else
            myread.Close()
        End If
        Return myOK
    End Function
    ''' <summary>
    ''' Reads columns 0 through myind inclusive, so mystr and mytype need at least myind+1 elements.
    ''' A column that cannot be read becomes "". The return value is always False.
    ''' </summary>
    Public Function Prep_Row(ByRef mystr() As String, ByRef myor As System.Data.OleDb.OleDbDataReader, ByVal mytype() As Integer, ByVal myind As Integer) As Boolean
        Dim myprec As Boolean = False
        Dim myi As Integer
        Dim myval As String
        Dim ex As Exception

        For myi = 0 To myind
            Try
                myval = myor.GetValue(myi).ToString
            Catch ex
                myval = ""
            End Try
            If mytype(myi) = 0 Then
                mystr(myi) = una_vir(myval)
            Else
                mystr(myi) = due_apo(myval)
            End If

        Next
        Return myprec
    End Function
    ''' <summary>
    ''' mystr0 is the statement up to its opening parenthesis. For row {"3.5","ab",""} with types
    ''' {0,1,1} and myind 2, it appends "3.5,'ab', NULL);". Type 0 values go in unquoted, so they
    ''' must already be valid SQL literals. Errors are shown in a message box and are not raised.
    ''' </summary>
    Public Sub fill_row_table(ByRef mycmd As System.Data.OleDb.OleDbCommand, ByVal myrow() As String, ByVal mystr0 As String, ByVal mytype() As Integer, ByVal myind As Integer)
        Dim mystr As String = mystr0
        Dim myi As Integer
        Dim ex As Exception

        For myi = 0 To myind
            If myi > 0 Then mystr += ","
            If myrow(myi) = "" Then
                mystr += " NULL"
            Else
                If mytype(myi) = 0 Then
                    mystr += myrow(myi)
                Else
                    mystr += "'" + myrow(myi) + "'"
                End If
            End If
        Next
        mystr += ");"
        mycmd.CommandText = mystr
        Try
            mycmd.ExecuteNonQuery()
        Catch ex
            MsgBox(ex.Message, MsgBoxStyle.Critical, "fill_row_table DB")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the 1-based position of the last backslash, or 0 if there is none. The last
    ''' character is not scanned. For "C:\a\b.mdb" the result is 5.
    ''' </summary>
    Public Function last_slash(ByVal mystr As String) As Integer
        Dim myfind As Integer = 0
        Dim mylen As Integer = mystr.Length - 1
        Dim myi As Integer
        For myi = 1 To mylen
            If Mid(mystr, myi, 1) = "\" Then myfind = myi
        Next
        Return myfind
    End Function
    ''' <summary>
    ''' "O'N" becomes "O''N": the quote is found at position 2, a second quote is inserted after it,
    ''' and myi skips past the pair.
    ''' </summary>
    Public Function due_apo(ByVal mystr As String) As String
        Dim myi As Integer
        Dim mylen As Integer
        Dim mysent As String = mystr

        If InStr(mysent, "'") > 0 Then
            ' The bound is read once, so it leaves room for every character to be doubled.
            mylen = mysent.Length * 2
            For myi = 1 To mylen
                If InStr(Mid(mysent, myi, 1), "'") > 0 Then
                    mysent = Mid(mysent, 1, myi) + "'" + Mid(mysent, myi + 1, mysent.Length - myi)
                    myi += 1
                End If
            Next myi
        End If
        Return mysent
    End Function
    ''' <summary>
    ''' Only the first comma becomes a point. For "3,14", InStr gives 2, and "3" + "." + "14" gives
    ''' "3.14".
    ''' </summary>
    Public Function una_vir(ByVal myval As String) As String
        If InStr(myval, ",") > 0 Then
            Return Mid(myval, 1, InStr(myval, ",") - 1) + "." + Mid(myval, InStr(myval, ",") + 1, myval.Length - InStr(myval, ","))
        Else
            Return myval
        End If
    End Function
    ''' <summary>
    ''' Splits the path at its last backslash. The result is True only if the folder equals
    ''' StartupPath and the six characters starting at the 13th character of the file name equal
    ''' descom. A path without a backslash gives Mid a negative length, which throws.
    ''' </summary>
    Public Function CheckIdentity(ByVal myfile As String, ByVal descom As String) As Boolean
        Dim myfind As Boolean = False
        Dim mydb As String
        Dim mypath As String
        Dim mypos As Integer

        mypos = last_slash(myfile)

        mypath = Mid(myfile, 1, mypos - 1)
        mydb = Mid(myfile, mypos + 13, 6)

        If mydb = descom Then
            If Application.StartupPath = mypath Then myfind = True
        End If
        Return myfind
    End Function
    Public Function CheckExistence(ByVal filectrl As String) As Boolean

        Dim myfind As Boolean = False

        ' Nome del file trovato.
        Dim myfile As String
        ' Elenco dei file .mdb presenti nella cartella del programma.
        Dim myfiles() As String = Directory.GetFiles(Application.StartupPath, "*.mdb")
        ' Si cerca un file il cui nome contenga la stringa specificata.
        For Each myfile In myfiles
            ' The match is tested against the full path, not only the file name. Any nonzero InStr
            ' position counts as True.
            If InStr(myfile, filectrl) Then myfind = True
        Next myfile
        CheckExistence = myfind
    End Function

End Module
