' Stand-in replacement for SQL Server used to run the program here: the T-SQL the program sends, made into SQLite SQL.

''' <summary>A piece of SQL text. Kind: w word or number, ' string, [ quoted name, space or comment, p punctuation.</summary>
Public Class Tok
    Public Text As String
    Public Kind As Char
    Public U As String   ' upper case, without the quotes of a quoted name
End Class

Public Module TSql

    ReadOnly Blank As New Tok With {.Text = "", .Kind = "p"c, .U = ""}
    ReadOnly TextTypes As String() = {"NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "TEXT"}
    ReadOnly Types As String() = TextTypes.Concat({"DECIMAL", "NUMERIC", "INT", "INTEGER", "BIGINT", "SMALLINT", "TINYINT", "BIT",
        "DATE", "DATETIME", "DATETIME2", "SMALLDATETIME", "FLOAT", "REAL", "MONEY"}).ToArray()

    Function Tokenize(s As String) As List(Of Tok)
        Dim list As New List(Of Tok), i = 0
        Dim at = Function(j As Integer) If(j < s.Length, s(j), ChrW(0))
        Dim isWord = Function(c As Char) Char.IsLetterOrDigit(c) OrElse "_@#$".IndexOf(c) >= 0
        While i < s.Length
            Dim c = s(i), j = i + 1, k = "p"c
            If Char.IsWhiteSpace(c) Then
                k = " "c
                While Char.IsWhiteSpace(at(j)) : j += 1 : End While
            ElseIf c = "-"c AndAlso at(j) = "-"c Then
                k = " "c
                j = s.IndexOf(vbLf, j)
                If j < 0 Then j = s.Length
            ElseIf c = "/"c AndAlso at(j) = "*"c Then
                k = " "c
                j = s.IndexOf("*/", j + 1)
                j = If(j < 0, s.Length, j + 2)
            ElseIf c = "'"c OrElse (Char.ToUpperInvariant(c) = "N"c AndAlso at(j) = "'"c) Then
                k = "'"c
                If c <> "'"c Then i += 1 : j += 1   ' N'...' is just '...'
                Do
                    j = s.IndexOf("'"c, j)
                    If j < 0 Then j = s.Length : Exit Do
                    j += 1
                    If at(j) <> "'"c Then Exit Do
                    j += 1
                Loop
            ElseIf c = "["c OrElse c = """"c Then
                k = "["c
                j = s.IndexOf(If(c = "["c, "]"c, """"c), j)
                j = If(j < 0, s.Length, j + 1)
            ElseIf isWord(c) Then
                k = "w"c
                While isWord(at(j)) OrElse (at(j) = "."c AndAlso Char.IsDigit(c)) : j += 1 : End While
            End If
            Dim t = s.Substring(i, j - i)
            list.Add(New Tok With {.Text = t, .Kind = k, .U = If(k = "["c AndAlso t.Length > 1, t.Substring(1, t.Length - 2), t).ToUpperInvariant()})
            i = j
        End While
        Return list
    End Function

    ''' <summary>Splits a batch into statements: at semicolons, GO lines, and where a new statement begins
    ''' (SELECT, INSERT, UPDATE, DELETE, CREATE, ALTER, DROP outside parentheses), as T-SQL does without semicolons.</summary>
    Function Split(sql As String) As List(Of List(Of Tok))
        Dim result As New List(Of List(Of Tok)), cur As New List(Of Tok)
        Dim depth = 0, first = "", prev = "", body = False, newLine = True
        Dim flush = Sub()
                        If first <> "" Then result.Add(cur)
                        cur = New List(Of Tok)
                        depth = 0 : first = "" : body = False
                    End Sub
        For Each t In Tokenize(sql)
            If t.Kind = " "c Then
                cur.Add(t)
                If t.Text.Contains(vbLf) Then newLine = True
                Continue For
            End If
            Dim w = If(t.Kind = "w"c AndAlso depth = 0, t.U, "")
            ' A GO at the start of a line ends a statement here, whereas SQL Server rejects GO;
            ' only client tools such as sqlcmd treat it as a separator.
            If t.Text = ";" AndAlso depth = 0 OrElse w = "GO" AndAlso newLine Then
                flush()
                Continue For
            End If
            Dim starts = False
            Select Case w
                Case "INSERT", "CREATE", "ALTER" : starts = True
                Case "UPDATE", "DELETE" : starts = prev <> "ON"
                Case "DROP" : starts = first <> "ALTER"
                Case "SELECT" : starts = Not {"UNION", "ALL", "EXCEPT", "INTERSECT", "AS"}.Contains(prev) AndAlso Not (first = "INSERT" AndAlso Not body)
            End Select
            If starts AndAlso first <> "" Then flush()
            If t.Text = "(" Then depth += 1
            If t.Text = ")" AndAlso depth > 0 Then depth -= 1
            If first = "" Then first = t.U
            If w = "VALUES" OrElse w = "SELECT" Then body = True
            prev = t.U
            newLine = False
            cur.Add(t)
        Next
        flush()
        Return result
    End Function

    ''' <summary>Gives the SQLite text of one statement.</summary>
    Function Rewrite(ts As List(Of Tok)) As String
        Dim sig As New List(Of Integer), dep As New List(Of Integer), d = 0
        For i = 0 To ts.Count - 1
            If ts(i).Kind = " "c Then Continue For
            If ts(i).Text = ")" Then d -= 1
            sig.Add(i)
            dep.Add(d)
            If ts(i).Text = "(" Then d += 1
        Next
        Dim o = ts.Select(Function(t) t.Text).ToArray()
        Dim S = Function(j As Integer) If(j >= 0 AndAlso j < sig.Count, ts(sig(j)), Blank)
        Dim clear = Sub(j As Integer) o(sig(j)) = ""
        Dim ddl = (S(0).U = "CREATE" OrElse S(0).U = "ALTER") AndAlso S(1).U = "TABLE"
        For j = 0 To sig.Count - 1
            Dim t = S(j)
            If t.Kind = "'"c Then Continue For
            Select Case t.U
                Case "SCOPE_IDENTITY"
                    ' last_insert_rowid gives 0 when the connection has inserted no row, where
                    ' SCOPE_IDENTITY gives NULL.
                    o(sig(j)) = "last_insert_rowid"
                Case "@@IDENTITY"
                    o(sig(j)) = "last_insert_rowid()"
                Case "INFORMATION_SCHEMA"
                    If S(j + 1).Text = "." AndAlso (S(j + 2).U = "TABLES" OrElse S(j + 2).U = "COLUMNS") Then
                        o(sig(j)) = "temp.INFORMATION_SCHEMA_" & S(j + 2).U
                        clear(j + 1) : clear(j + 2)
                    End If
                Case "TOP"
                    ' SELECT TOP n / TOP (n): LIMIT n at the end of that SELECT
                    If t.Kind = "w"c AndAlso (S(j - 1).U = "SELECT" OrElse S(j - 1).U = "DISTINCT") Then
                        ' Only a TOP right after SELECT or DISTINCT becomes LIMIT; TOP in UPDATE
                        ' or DELETE, and the PERCENT or WITH TIES forms, are not translated.
                        Dim p = If(S(j + 1).Text = "(", 3, 1), n = S(j + If(p = 3, 2, 1)).Text
                        For q = 0 To p : clear(j + q) : Next
                        Dim e = j + p + 1
                        While e < sig.Count AndAlso Not (S(e).Text = ")" AndAlso dep(e) < dep(j)) : e += 1 : End While
                        If e < sig.Count Then o(sig(e)) = " LIMIT " & n & " " & o(sig(e)) Else o(sig(e - 1)) &= " LIMIT " & n
                    End If
                Case Else
                    ' a column type in CREATE TABLE / ALTER TABLE ADD: after the column name
                    If ddl AndAlso (t.Kind = "w"c OrElse t.Kind = "["c) AndAlso Types.Contains(t.U) AndAlso
                        (S(j - 1).Kind = "w"c OrElse S(j - 1).Kind = "["c) AndAlso
                        (S(j - 2).Text = "(" OrElse S(j - 2).Text = "," OrElse S(j - 2).U = "ADD" OrElse S(j - 2).U = "COLUMN") Then
                        o(sig(j)) = t.U.ToLowerInvariant()
                        Dim e = j + 1
                        If S(e).Text = "(" Then
                            If S(e + 1).U = "MAX" Then clear(e) : clear(e + 1) : clear(e + 2)
                            While e < sig.Count AndAlso S(e).Text <> ")" : e += 1 : End While
                            e += 1
                        End If
                        If TextTypes.Contains(t.U) Then o(sig(e - 1)) &= " COLLATE NOCASE"
                        If S(e).U = "IDENTITY" Then
                            ' IDENTITY makes the column the primary key and its (seed, increment)
                            ' is cleared, so numbering starts at 1 in steps of 1; SQL Server makes
                            ' no key from IDENTITY and keeps the given seed and step.
                            o(sig(j)) = "INTEGER PRIMARY KEY AUTOINCREMENT"
                            clear(e)
                            If S(e + 1).Text = "(" Then
                                Do
                                    e += 1
                                    clear(e)
                                Loop Until e >= sig.Count - 1 OrElse S(e).Text = ")"
                            End If
                        End If
                    End If
            End Select
        Next
        Return String.Concat(o)
    End Function

End Module
