' Stand-in for InTheHand.AdoceNet, ADOCE over the device's Pocket Access file: the Connection and
' Recordset that Tägliche Aufgaben uses, keeping the database in SQLite through Mono.Data.Sqlite
' (Debian's libmono-sqlite4.0-cil). A Recordset holds the rows of its SELECT; AbsolutePosition is
' 1-based, AddNew appends a row, Update writes the current row, Delete removes it (the next moves up).
' Columns declared datetime hold "yyyy-MM-dd HH:mm:ss" and read back as Date; bit columns read back as
' Boolean; a quoted date compared with a datetime column is read in the current culture.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace InTheHand.AdoceNet

    Public Class Connection
        Friend Db As SqliteConnection

        Public Sub Open(ByVal path As String)
            Close()
            Db = New SqliteConnection("Data Source=" & path)
            Db.Open()
        End Sub

        Public Sub Close()
            If Db IsNot Nothing Then Db.Close()
            Db = Nothing
        End Sub
    End Class

    Public Class Field
        Private ReadOnly rs As Recordset
        Private ReadOnly index As Integer

        Friend Sub New(ByVal rs As Recordset, ByVal index As Integer)
            Me.rs = rs
            Me.index = index
        End Sub

        Public Property Value As Object
            Get
                Return rs.GetValue(index)
            End Get
            Set(ByVal value As Object)
                rs.SetValue(index, value)
            End Set
        End Property
    End Class

    Public Class Fields
        Private ReadOnly rs As Recordset

        Friend Sub New(ByVal rs As Recordset)
            Me.rs = rs
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Field
            Get
                Dim i = rs.Columns.FindIndex(Function(c) String.Equals(c, name, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New ArgumentException("Unknown field: " & name)
                Return New Field(rs, i)
            End Get
        End Property
    End Class

    Public Class Recordset
        Private Const Iso As String = "yyyy-MM-dd HH:mm:ss"

        Private Class Row
            Public Id As Long
            Public Values() As Object
            Public Changed As New HashSet(Of Integer)
        End Class

        Friend ReadOnly Columns As New List(Of String)
        Private ReadOnly types As New List(Of String)
        Private ReadOnly rows As New List(Of Row)
        Private pos As Integer
        Private cn As Connection
        Private table As String

        Public Sub Open(ByVal sql As String, Optional ByVal activeConnection As Connection = Nothing, Optional ByVal cursorType As Integer = 0)
            Close()
            Dim m = Regex.Match(sql, "^\s*CREATE\s+DATABASE\s+'(.*)'\s*$", RegexOptions.IgnoreCase)
            If m.Success Then
                SqliteConnection.CreateFile(m.Groups(1).Value.Replace("''", "'"))
                Return
            End If
            cn = activeConnection
            Using cmd = cn.Db.CreateCommand()
                m = Regex.Match(sql, "^\s*SELECT\s.*?\sFROM\s+\[?(\w+)\]?", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If Not m.Success Then
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    Return
                End If
                table = m.Groups(1).Value
                Dim declared = ColumnTypes()
                ' A quoted date compared with a datetime column becomes a parameter in the stored form.
                sql = Regex.Replace(sql, "\[?(\w+)\]?\s*(=|<>|>=|<=|<|>)\s*'((?:[^']|'')*)'",
                    Function(c)
                        Dim t As String = Nothing
                        If Not declared.TryGetValue(c.Groups(1).Value, t) OrElse t <> "datetime" Then Return c.Value
                        Dim p = "@d" & cmd.Parameters.Count
                        cmd.Parameters.Add(New SqliteParameter(p, ToDb(t, c.Groups(3).Value.Replace("''", "'"))))
                        Return c.Value.Substring(0, c.Groups(3).Index - c.Index - 1) & p
                    End Function)
                cmd.CommandText = Regex.Replace(sql, "^\s*SELECT\s", "SELECT rowid, ", RegexOptions.IgnoreCase)
                Using r = cmd.ExecuteReader()
                    For i = 1 To r.FieldCount - 1
                        Columns.Add(r.GetName(i))
                        Dim t As String = Nothing
                        declared.TryGetValue(r.GetName(i), t)
                        types.Add(t)
                    Next
                    While r.Read()
                        Dim row As New Row With {.Id = Convert.ToInt64(r.GetValue(0))}
                        ReDim row.Values(Columns.Count - 1)
                        For i = 1 To r.FieldCount - 1
                            row.Values(i - 1) = FromDb(types(i - 1), r.GetValue(i))
                        Next
                        rows.Add(row)
                    End While
                End Using
            End Using
        End Sub

        Private Function ColumnTypes() As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Using cmd = cn.Db.CreateCommand()
                cmd.CommandText = "PRAGMA table_info([" & table & "])"
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        result(CStr(r("name"))) = CStr(r("type")).ToLowerInvariant()
                    End While
                End Using
            End Using
            Return result
        End Function

        Private Shared Function ToDb(ByVal type As String, ByVal value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If type = "datetime" Then Return CDate(value).ToString(Iso, CultureInfo.InvariantCulture)
            If type = "bit" Then Return If(CBool(value), 1, 0)
            Return value
        End Function

        Private Shared Function FromDb(ByVal type As String, ByVal value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If type = "datetime" AndAlso TypeOf value Is String Then Return Date.ParseExact(CStr(value), Iso, CultureInfo.InvariantCulture)
            If type = "bit" Then Return Convert.ToBoolean(value)
            Return value
        End Function

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return rows.Count
            End Get
        End Property

        Public Property AbsolutePosition As Integer
            Get
                Return pos + 1
            End Get
            Set(ByVal value As Integer)
                If value < 1 OrElse value > rows.Count Then Throw New ArgumentOutOfRangeException(NameOf(AbsolutePosition))
                pos = value - 1
            End Set
        End Property

        Private Function Current() As Row
            If pos >= rows.Count Then Throw New InvalidOperationException("No current record.")
            Return rows(pos)
        End Function

        Friend Function GetValue(ByVal index As Integer) As Object
            Return Current().Values(index)
        End Function

        Friend Sub SetValue(ByVal index As Integer, ByVal value As Object)
            Dim row = Current()
            row.Values(index) = FromDb(types(index), ToDb(types(index), value))
            row.Changed.Add(index)
        End Sub

        ''' <summary>
        ''' Unlike ADO, neither AddNew nor a change of AbsolutePosition saves pending edits of the
        ''' current row. A row added here without Update stays in the list with Id 0 and never
        ''' reaches the database.
        ''' </summary>
        Public Sub AddNew()
            Dim row As New Row
            ReDim row.Values(Columns.Count - 1)
            For i = 0 To Columns.Count - 1
                row.Values(i) = DBNull.Value
            Next
            rows.Add(row)
            pos = rows.Count - 1
        End Sub

        Public Sub Update()
            Dim row = Current()
            If row.Changed.Count = 0 AndAlso row.Id <> 0 Then Return
            Using cmd = cn.Db.CreateCommand()
                Dim names = row.Changed.Select(Function(i) "[" & Columns(i) & "]").ToArray()
                Dim params = row.Changed.Select(Function(i) "@p" & i).ToArray()
                For Each i In row.Changed
                    cmd.Parameters.Add(New SqliteParameter("@p" & i, ToDb(types(i), row.Values(i))))
                Next
                If row.Id = 0 Then
                    cmd.CommandText = "INSERT INTO [" & table & "] (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", params) & "); SELECT last_insert_rowid()"
                    If names.Length = 0 Then cmd.CommandText = "INSERT INTO [" & table & "] DEFAULT VALUES; SELECT last_insert_rowid()"
                    row.Id = Convert.ToInt64(cmd.ExecuteScalar())
                Else
                    cmd.CommandText = "UPDATE [" & table & "] SET " & String.Join(", ", names.Select(Function(n, k) n & " = " & params(k))) & " WHERE rowid = @id"
                    cmd.Parameters.Add(New SqliteParameter("@id", row.Id))
                    cmd.ExecuteNonQuery()
                End If
            End Using
            row.Changed.Clear()
        End Sub

        Public Sub Delete()
            Dim row = Current()
            If row.Id <> 0 Then
                Using cmd = cn.Db.CreateCommand()
                    cmd.CommandText = "DELETE FROM [" & table & "] WHERE rowid = @id"
                    cmd.Parameters.Add(New SqliteParameter("@id", row.Id))
                    cmd.ExecuteNonQuery()
                End Using
            End If
            ' In ADO, a deleted record stays current until the cursor is moved. Here the row
            ' leaves the list at once, so the same AbsolutePosition reads the following row, and
            ' after the last row is deleted there is no current record.
            rows.RemoveAt(pos)
        End Sub

        Public Sub Close()
            rows.Clear()
            Columns.Clear()
            types.Clear()
            pos = 0
            cn = Nothing
        End Sub
    End Class

End Namespace
