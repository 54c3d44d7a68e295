' Stand-in replacement for SQL Server used to run the program here: the databases, kept in SQLite files.
' Database X is <folder>/X.main.db, with X.dbo.db attached as schema dbo and X.cdn.db as schema cdn.

''' <summary>What one statement gave: an error, or a row count, and rows with their columns when it was a query.</summary>
Public Class Result
    Public Kind As String
    Public Err As String
    Public Count As Long = -1
    Public Names As String()
    Public Types As Char()   ' i int, f float, d decimal, b bit, t datetime2, s nvarchar
    Public Sizes As Integer()
    Public Scales As Integer()
    Public Rows As List(Of Object())
End Class

''' <summary>One database opened for one client connection.</summary>
Public Class Database
    Public Shared Folder As String
    Public Shared ReadOnly Seeds As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ' SQLite work of all connections is done one batch at a time.
    Shared ReadOnly Gate As New Object
    ' The reader's own conversions follow the declared column types; the storage class of each value comes from here.
    Shared ReadOnly SqliteType As MethodInfo = GetType(SqliteDataReader).GetMethod("GetSQLiteType", BindingFlags.NonPublic Or BindingFlags.Instance)
    Shared ReadOnly Affinity As FieldInfo = SqliteType.ReturnType.GetField("Affinity", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
    ReadOnly Conn As SqliteConnection

    Public Sub New(name As String)
        SyncLock Gate
            Dim file = FilePrefix(name)
            ' Any database name is accepted: missing files are created empty (then seeded, if a
            ' seed is set), where SQL Server would refuse a login to a database that does not
            ' exist.
            Dim isNew = Not IO.File.Exists(file & ".main.db")
            Conn = New SqliteConnection("Data Source=" & file & ".main.db")
            Conn.Open()
            Dim tables = "SELECT 'dbo' AS s, 'main' AS db, name FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' " &
                "UNION ALL SELECT 'dbo', 'dbo', name FROM dbo.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' " &
                "UNION ALL SELECT 'cdn', 'cdn', name FROM cdn.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%'"
            Dim names = $"{Quote(name)} COLLATE NOCASE AS TABLE_CATALOG, t.s COLLATE NOCASE AS TABLE_SCHEMA, t.name COLLATE NOCASE AS TABLE_NAME"
            ' Only these two INFORMATION_SCHEMA views exist, with these columns only; tables of
            ' the main file appear under schema dbo.
            Exec($"ATTACH {Quote(file & ".dbo.db")} AS dbo; ATTACH {Quote(file & ".cdn.db")} AS cdn;" &
                $"CREATE TEMP VIEW INFORMATION_SCHEMA_TABLES AS SELECT {names}, 'BASE TABLE' AS TABLE_TYPE FROM ({tables}) t;" &
                $"CREATE TEMP VIEW INFORMATION_SCHEMA_COLUMNS AS SELECT {names}, c.name COLLATE NOCASE AS COLUMN_NAME, " &
                "replace(lower(CASE WHEN instr(c.type, '(') > 0 THEN substr(c.type, 1, instr(c.type, '(') - 1) ELSE c.type END), 'integer', 'int') AS DATA_TYPE " &
                $"FROM ({tables}) t, pragma_table_info(t.name, t.db) c")
            If isNew AndAlso Seeds.ContainsKey(name) Then Run(IO.File.ReadAllText(Seeds(name)), Nothing)
        End SyncLock
    End Sub

    ' The files of a database are found whatever the case of its name.
    Shared Function FilePrefix(name As String) As String
        For Each c In Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        Dim found = Directory.GetFiles(Folder, "*.main.db").Select(Function(f) Path.GetFileName(f).Replace(".main.db", "")).
            FirstOrDefault(Function(f) String.Equals(f, name, StringComparison.OrdinalIgnoreCase))
        Return Path.Combine(Folder, If(found, name))
    End Function

    Shared Function Quote(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Public Sub Close()
        Conn.Dispose()
    End Sub

    Sub Exec(sql As String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs a T-SQL batch statement by statement in one transaction; stops at the first error.</summary>
    Public Function Run(sql As String, params As List(Of KeyValuePair(Of String, Object))) As List(Of Result)
        Dim results As New List(Of Result)
        SyncLock Gate
            ' Unlike SQL Server, where many run-time errors end only their statement, the first
            ' error here ends the whole batch, and what ran before it is still committed.
            Exec("BEGIN")
            Try
                For Each st In TSql.Split(sql)
                    Dim r As New Result With {.Kind = st.First(Function(t) t.Kind <> " "c).U}
                    results.Add(r)
                    Dim text = ""
                    Try
                        text = TSql.Rewrite(st)
                        RunOne(text, params, r)
                    Catch ex As Exception
                        r.Err = String.Join(": ", ex.Message.Split({vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries))
                        Console.Error.WriteLine("SqlServer error: " & r.Err & " in: " & text.Trim())
                        Exit For
                    End Try
                Next
            Finally
                Try
                    Exec("COMMIT")
                Catch ex As Exception
                End Try
            End Try
        End SyncLock
        Return results
    End Function

    Sub RunOne(text As String, params As List(Of KeyValuePair(Of String, Object)), r As Result)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = text
            If params IsNot Nothing Then
                For Each p In params
                    Dim sp = cmd.CreateParameter()
                    sp.ParameterName = p.Key
                    sp.Value = p.Value
                    cmd.Parameters.Add(sp)
                Next
            End If
            Using rd = cmd.ExecuteReader()
                Dim n = rd.FieldCount
                If n > 0 Then
                    r.Names = Enumerable.Range(0, n).Select(Function(i) rd.GetName(i)).ToArray()
                    Dim decl = Enumerable.Range(0, n).Select(Function(i) If(rd.GetDataTypeName(i), "")).ToArray()
                    r.Rows = New List(Of Object())
                    While rd.Read()
                        Dim row(n - 1) As Object
                        For i = 0 To n - 1
                            row(i) = Raw(rd, i)
                        Next
                        r.Rows.Add(row)
                    End While
                    r.Count = r.Rows.Count
                    Describe(r, decl)
                End If
            End Using
        End Using
        If r.Kind = "INSERT" OrElse r.Kind = "UPDATE" OrElse r.Kind = "DELETE" Then
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = "SELECT changes()"
                r.Count = CLng(cmd.ExecuteScalar())
            End Using
        End If
    End Sub

    Shared Function Raw(rd As SqliteDataReader, i As Integer) As Object
        Select Case CInt(Affinity.GetValue(SqliteType.Invoke(rd, New Object() {i})))
            Case 1 : Return rd.GetInt64(i)
            Case 2 : Return rd.GetDouble(i)
            Case 3, 4 : Return rd.GetString(i)
        End Select
        Return DBNull.Value
    End Function

    ''' <summary>Chooses each column's TDS type from its declared type (or its first value) and converts the values;
    ''' a column whose values do not fit its type is sent as text.</summary>
    Shared Sub Describe(r As Result, decl As String())
        Dim n = decl.Length
        r.Types = New Char(n - 1) {}
        r.Sizes = New Integer(n - 1) {}
        r.Scales = New Integer(n - 1) {}
        For i = 0 To n - 1
            Dim d = decl(i).ToLowerInvariant(), c = i, k = "s"c, size = If(d.Contains("bigint"), 8, 4), scale = 0
            If d = "" Then
                Dim v = r.Rows.Select(Function(row) row(c)).FirstOrDefault(Function(x) x IsNot DBNull.Value)
                ' An expression column takes its kind from its first non-null value, and a column
                ' holding only nulls is sent as int.
                k = If(TypeOf v Is Double, "f"c, If(TypeOf v Is String, "s"c, "i"c))
            ElseIf d.Contains("bit") Then
                k = "b"c
            ElseIf d.Contains("int") Then
                ' smallint and tinyint columns also land here and are sent as 4-byte int.
                k = "i"c
            ElseIf d.StartsWith("dec") OrElse d.StartsWith("num") Then
                k = "d"c
                Dim m = RegularExpressions.Regex.Match(d, "\((\d+)\s*(?:,\s*(\d+))?")
                size = If(m.Success, Math.Min(38, CInt(m.Groups(1).Value)), 18)
                scale = If(m.Groups(2).Success, Math.Min(size, CInt(m.Groups(2).Value)), 0)
            ElseIf d.Contains("float") OrElse d.Contains("real") OrElse d.Contains("doub") Then
                k = "f"c
            ElseIf d.StartsWith("date") Then
                k = "t"c
            End If
            Dim vals(r.Rows.Count - 1) As Object
            For j = 0 To vals.Length - 1
                Dim v = r.Rows(j)(i)
                vals(j) = If(v Is DBNull.Value, v, Convert(v, k, size, scale))
                ' A value that does not fit makes the whole column text, from its first row again,
                ' where SQL Server would have failed the conversion.
                If vals(j) Is Nothing Then
                    k = "s"c
                    j = -1
                End If
            Next
            For j = 0 To vals.Length - 1
                r.Rows(j)(i) = vals(j)
            Next
            Dim values = vals.Where(Function(v) v IsNot DBNull.Value)
            If k = "i"c AndAlso values.Any(Function(v) CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then size = 8
            ' Text columns are sized by content as nvarchar(4000) or nvarchar(max), not by
            ' declared length; unmatched declared types such as money, time, smalldatetime or
            ' uniqueidentifier also end here as nvarchar.
            If k = "s"c Then size = If(values.Any(Function(v) CStr(v).Length > 4000), &HFFFF, 8000)
            r.Types(i) = k
            r.Sizes(i) = size
            r.Scales(i) = scale
        Next
    End Sub

    ' Gives the value as the column's kind, or Nothing when it cannot be.
    Shared Function Convert(v As Object, k As Char, prec As Integer, scale As Integer) As Object
        Dim isNum = TypeOf v Is Long OrElse TypeOf v Is Double, inv = CultureInfo.InvariantCulture
        Try
            Select Case k
                Case "i"c
                    If isNum AndAlso Math.Floor(v) = v Then Return CLng(v)
                Case "b"c
                    If isNum Then Return CDbl(v) <> 0
                Case "f"c
                    Return If(isNum, CDbl(v), Double.Parse(v, NumberStyles.Float, inv))
                Case "d"c
                    Dim x = If(isNum, CDec(v), Decimal.Parse(v, NumberStyles.Float, inv))
                    Return SqlDecimal.ConvertToPrecScale(New SqlDecimal(x), prec, scale)
                Case "t"c
                    If TypeOf v Is String Then Return DateTime.Parse(v, inv)
                Case Else
                    Return If(TypeOf v Is Double, CDbl(v).ToString("R", inv), System.Convert.ToString(v, inv))
            End Select
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

End Class

''' <summary>NOCASE made to ignore the case of all letters (SQLite's own knows only A-Z), in Polish order like Polish_CI_AS.</summary>
<SqliteFunction(Name:="NOCASE", FuncType:=FunctionType.Collation)>
Public Class NoCase
    Inherits SqliteFunction
    Shared ReadOnly Polish As CompareInfo = CultureInfo.GetCultureInfo("pl-PL").CompareInfo

    Public Overrides Function Compare(a As String, b As String) As Integer
        Return Polish.Compare(a, b, CompareOptions.IgnoreCase)
    End Function
End Class
