' Oracle.DataAccess stand-in (a stand-in for the Oracle client ODP.NET, handing on to Npgsql and a local
' PostgreSQL server that stands in for the Oracle server): rewrites the two Oracle-only forms of the
' program's SQL that no PostgreSQL function can supply, just before the text goes to PostgreSQL.
'   WHERE ... ROWNUM = 1 ...        → the condition becomes TRUE and LIMIT 1 is appended
'   FROM a x, b y WHERE y.K(+)=x.K  → FROM a x LEFT JOIN b y ON y.K=x.K
' Everything else goes unchanged.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace Global.Oracle.DataAccess.Client

    Friend Module OracleSql

        Friend Function Rewrite(sql As String) As String
            If sql.Contains("(+)") Then sql = RewriteOuterJoins(sql)
            ' ROWNUM = 1 of the statement itself (not of a subquery): one row.
            Dim rownum As Match = Regex.Match(Mask(sql), "\bROWNUM\s*=\s*1\b", RegexOptions.IgnoreCase)
            If rownum.Success Then
                sql = sql.Substring(0, rownum.Index) & "TRUE" & sql.Substring(rownum.Index + rownum.Length) & " LIMIT 1"
            End If
            Return sql
        End Function

        ''' <summary>
        ''' Oracle's ANSI-89 outer joins. The FROM list of the statement is split at its commas and the
        ''' WHERE at its ANDs. Each condition holding "alias.COL(+)" moves, without the (+), into the ON of
        ''' a LEFT JOIN of that alias's table; the other tables stay inner (CROSS JOIN, their conditions
        ''' stay in the WHERE), and the LEFT JOINs follow them in FROM-list order, so rows of the other
        ''' tables are kept when the (+) table has no match, as in Oracle.
        ''' </summary>
        Private Function RewriteOuterJoins(sql As String) As String
            Dim top As String = Mask(sql)
            Dim fromKw As Match = Regex.Match(top, "\bFROM\b", RegexOptions.IgnoreCase)
            Dim whereKw As Match = Regex.Match(top, "\bWHERE\b", RegexOptions.IgnoreCase)
            If Not fromKw.Success OrElse Not whereKw.Success Then Return sql
            Dim tail As Match = New Regex("\b(GROUP\s+BY|ORDER\s+BY|HAVING|UNION)\b|$", RegexOptions.IgnoreCase).Match(top, whereKw.Index)

            Dim tables As List(Of String) = SplitTop(sql, top, fromKw.Index + fromKw.Length, whereKw.Index, ",")
            Dim conditions As List(Of String) = SplitTop(sql, top, whereKw.Index + whereKw.Length, tail.Index, "\bAND\b")

            ' alias of the (+) table → its join conditions
            Dim joinOn As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            Dim kept As New List(Of String)
            For Each cond As String In conditions
                Dim outer As Match = Regex.Match(cond, "(\w+)\.\w+\s*\(\+\)")
                If outer.Success Then
                    If Not joinOn.ContainsKey(outer.Groups(1).Value) Then joinOn(outer.Groups(1).Value) = New List(Of String)
                    joinOn(outer.Groups(1).Value).Add(cond.Replace("(+)", ""))
                Else
                    kept.Add(cond)
                End If
            Next

            Dim inner As List(Of String) = tables.Where(Function(t) Not joinOn.ContainsKey(AliasOf(t))).ToList()
            Dim joins As String = String.Join(" CROSS JOIN ", inner)
            For Each t As String In tables.Where(Function(x) joinOn.ContainsKey(AliasOf(x)))
                joins &= " LEFT JOIN " & t & " ON " & String.Join(" AND ", joinOn(AliasOf(t)))
            Next

            Return sql.Substring(0, fromKw.Index) & "FROM " & joins &
                If(kept.Count > 0, " WHERE " & String.Join(" AND ", kept), "") & " " & sql.Substring(tail.Index)
        End Function

        ' "URTZM um" → um, "(SELECT ...) ec" → ec, "TENPO" → TENPO
        Private Function AliasOf(table As String) As String
            Return Regex.Match(table, "(\w+)\s*$").Groups(1).Value
        End Function

        ' The pieces of sql between first and last, cut where separator is found in the masked text.
        Private Function SplitTop(sql As String, top As String, first As Integer, last As Integer, separator As String) As List(Of String)
            Dim pieces As New List(Of String)
            For Each sep As Match In New Regex(separator, RegexOptions.IgnoreCase).Matches(top.Substring(0, last), first)
                pieces.Add(sql.Substring(first, sep.Index - first).Trim())
                first = sep.Index + sep.Length
            Next
            pieces.Add(sql.Substring(first, last - first).Trim())
            Return pieces
        End Function

        ' sql with string literals and everything in parentheses (the parentheses too) replaced by '~',
        ' same length: keywords, commas and ANDs found in it belong to the statement's own level.
        Private Function Mask(sql As String) As String
            Dim chars() As Char = sql.ToCharArray()
            Dim depth As Integer = 0
            Dim inQuote As Boolean = False
            For i As Integer = 0 To chars.Length - 1
                Dim c As Char = chars(i)
                Dim blank As Boolean = inQuote OrElse depth > 0 OrElse c = "'"c OrElse c = "("c OrElse c = ")"c
                If c = "'"c Then
                    inQuote = Not inQuote
                ElseIf Not inQuote AndAlso c = "("c Then
                    depth += 1
                ElseIf Not inQuote AndAlso c = ")"c Then
                    depth -= 1
                End If
                If blank Then chars(i) = "~"c
            Next
            Return New String(chars)
        End Function

    End Module

End Namespace
