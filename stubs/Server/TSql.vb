' Part of the stand-in for the framework's server: the given SQL is T-SQL for SQL Server. This
' rewrites only the T-SQL forms the business objects use into SQLite before the connection runs
' them: N'…', TOP n, ISNULL(, with (nolock), IF OBJECT_ID … DROP TABLE, DATEADD(day, …), the
' index name of CREATE INDEX, UPDATE a SET … FROM …, DELETE a FROM … and
' dbo.BillOfMaterialsArticle(n).
Imports System.Text.RegularExpressions

Namespace Server

    Public Module TSql

        Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        ''' <summary>Rewrites one statement. isView tells whether a name is a view (its key is ID) or a table (rowid).</summary>
        Public Function Rewrite(sql As String, isView As Func(Of String, Boolean)) As String
            Dim strings As New List(Of String)
            Dim s = Mask(sql, strings)
            s = Regex.Replace(s, "\bwith\s*\(\s*nolock\s*\)", "", Opts)
            s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", Opts)
            s = Regex.Replace(s, "\bIF\s+OBJECT_ID\s*\(\s*\x01\d+\x02\s*,\s*\x01\d+\x02\s*\)\s+IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+(\w+)", "DROP TABLE IF EXISTS $1", Opts)
            s = Regex.Replace(s, "\bDATEADD\s*\(\s*day\s*,", "DATEADD('day',", Opts)
            ' Index names are per table in SQL Server and per database in SQLite.
            s = Regex.Replace(s, "^(\s*CREATE\s+INDEX\s+)(\w+)(\s+ON\s+)(\w+)", "$1$4_$2$3$4", Opts)
            s = Regex.Replace(s, "\bdbo\.BillOfMaterialsArticle\s*\(\s*(\d+)\s*\)",
                "(SELECT CR.IDGRArticle AS IDGRArticle, CR.IDGRUnit AS IDGRUnit, CR.ID AS IDGRArtCompletionRow, CR.IDDRStore AS IDDRStore, CR.BaseQuantity AS BaseQuantity FROM GRArtCompletion C INNER JOIN GRArtCompletionRow CR ON CR.IDGRArtCompletion=C.ID WHERE C.IDGRArticle=$1)", Opts)
            Dim top = Regex.Match(s, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s+(\d+)\s+", Opts)
            If top.Success Then s = top.Groups(1).Value & s.Substring(top.Length) & " LIMIT " & top.Groups(2).Value
            s = RewriteUpdate(s, isView)
            s = RewriteDelete(s, isView)
            Return Unmask(s, strings)
        End Function

        ''' <summary>Replaces each string literal by a numbered mark and drops the N of N'…'.</summary>
        Private Function Mask(sql As String, strings As List(Of String)) As String
            Dim sb As New Text.StringBuilder
            Dim i = 0
            While i < sql.Length
                Dim c = sql(i)
                If c = "'"c Then
                    Dim j = i + 1
                    While j < sql.Length
                        If sql(j) = "'"c Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then
                                j += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        j += 1
                    End While
                    strings.Add(sql.Substring(i, Math.Min(j + 1, sql.Length) - i))
                    sb.Append(ChrW(1)).Append(strings.Count - 1).Append(ChrW(2))
                    i = j + 1
                ElseIf (c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c AndAlso
                        (i = 0 OrElse Not IsWordChar(sql(i - 1))) Then
                    i += 1
                Else
                    sb.Append(c)
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        Private Function Unmask(s As String, strings As List(Of String)) As String
            Return Regex.Replace(s, "\x01(\d+)\x02", Function(m) strings(CInt(m.Groups(1).Value)))
        End Function

        ''' <summary>Position of the first keyword at parenthesis depth 0 from start, or -1.</summary>
        Private Function TopLevel(s As String, keyword As String, start As Integer) As Integer
            Dim depth = 0
            For i = start To s.Length - keyword.Length
                Select Case s(i)
                    Case "("c : depth += 1
                    Case ")"c : depth -= 1
                End Select
                If depth = 0 AndAlso String.Compare(s, i, keyword, 0, keyword.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                        (i = 0 OrElse Not IsWordChar(s(i - 1))) AndAlso
                        (i + keyword.Length = s.Length OrElse Not IsWordChar(s(i + keyword.Length))) Then Return i
            Next
            Return -1
        End Function

        Private Function IsWordChar(c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c
        End Function

        ''' <summary>The table that target stands for in a FROM list.</summary>
        Private Function TableOf(target As String, fromList As String) As String
            For Each m As Match In Regex.Matches(fromList, "(?<![\w.])([A-Za-z_]\w*)\s+(?:AS\s+)?" & target & "\b(?!\s*\.)", Opts)
                Dim name = m.Groups(1).Value
                If Not Regex.IsMatch(name, "^(JOIN|ON|AND|OR|FROM|WHERE|INNER|LEFT|OUTER|CROSS|NOT|AS)$", RegexOptions.IgnoreCase) Then Return name
            Next
            Return target
        End Function

        Private Function KeyOf(table As String, isView As Func(Of String, Boolean)) As String
            Return If(isView(table), "ID", "rowid")
        End Function

        ' UPDATE a SET … FROM <tables> WHERE … becomes UPDATE <table of a> AS UpdTarget SET … FROM
        ' <tables> WHERE UpdTarget.key = a.key AND (…), because SQLite cannot see the target from an
        ' ON clause.
        Private Function RewriteUpdate(s As String, isView As Func(Of String, Boolean)) As String
            Dim head = Regex.Match(s, "^\s*UPDATE\s+(\w+)\s+SET\s+", Opts)
            If Not head.Success Then Return s
            Dim fromPos = TopLevel(s, "FROM", head.Length)
            If fromPos < 0 Then Return s
            Dim target = head.Groups(1).Value
            Dim wherePos = TopLevel(s, "WHERE", fromPos)
            Dim setPart = s.Substring(head.Length, fromPos - head.Length)
            Dim fromList = If(wherePos < 0, s.Substring(fromPos + 4), s.Substring(fromPos + 4, wherePos - fromPos - 4))
            Dim table = TableOf(target, fromList)
            Dim key = KeyOf(table, isView)
            Dim result = "UPDATE " & table & " AS UpdTarget SET " & setPart & " FROM " & fromList & " WHERE UpdTarget." & key & " = " & target & "." & key
            If wherePos >= 0 Then result &= " AND (" & s.Substring(wherePos + 5) & ")"
            Return result
        End Function

        ' DELETE a FROM … becomes DELETE FROM <table of a> WHERE key IN (SELECT a.key FROM …).
        Private Function RewriteDelete(s As String, isView As Func(Of String, Boolean)) As String
            Dim head = Regex.Match(s, "^\s*DELETE\s+(?!FROM\b)(\w+)\s+FROM\s+", Opts)
            If Not head.Success Then Return s
            Dim target = head.Groups(1).Value
            Dim rest = s.Substring(head.Length)
            Dim wherePos = TopLevel(rest, "WHERE", 0)
            Dim table = TableOf(target, If(wherePos < 0, rest, rest.Substring(0, wherePos)))
            Dim key = KeyOf(table, isView)
            Return "DELETE FROM " & table & " WHERE " & key & " IN (SELECT " & target & "." & key & " FROM " & rest & ")"
        End Function

    End Module

End Namespace
