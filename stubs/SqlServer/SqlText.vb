' Stand-in for SQL Server (a TDS endpoint that hands the SQL to PostgreSQL), written for this
' project's tests and local runs. This file: the plain scan of statement text that finds
' identifiers and @parameters outside '...' literals and comments, the one rewrite allowed
' (CONVERT(varchar(n), x) -> CAST(x AS varchar(n))), and the spelling of result column names.
Imports System.Text
Imports System.Text.RegularExpressions

Module SqlText
    Public Enum Kind
        Other
        Literal
        Ident
        Param
    End Enum

    Public Structure Token
        Public Kind As Kind
        Public Start As Integer
        Public Length As Integer
    End Structure

    Private Function IsIdentChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c
    End Function

    ''' <summary>Splits sql into tokens; whitespace, comments and punctuation are Other.</summary>
    Public Function Scan(sql As String) As List(Of Token)
        Dim toks As New List(Of Token)
        Dim n = sql.Length
        Dim i = 0
        While i < n
            Dim start = i
            Dim c = sql(i)
            Dim nxt = If(i + 1 < n, sql(i + 1), ControlChars.NullChar)
            Dim k = Kind.Other
            If c = "'"c Then
                k = Kind.Literal
                i += 1
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    i += 1
                End While
            ElseIf c = "-"c AndAlso nxt = "-"c Then
                While i < n AndAlso sql(i) <> ControlChars.Lf : i += 1 : End While
            ElseIf c = "/"c AndAlso nxt = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2)
            ElseIf c = """"c Then
                Dim e = sql.IndexOf(""""c, i + 1)
                i = If(e < 0, n, e + 1)
            ElseIf c = "@"c AndAlso nxt = "@"c Then
                i += 2
                While i < n AndAlso IsIdentChar(sql(i)) : i += 1 : End While
            ElseIf c = "@"c AndAlso (Char.IsLetter(nxt) OrElse nxt = "_"c) Then
                k = Kind.Param
                i += 1
                While i < n AndAlso IsIdentChar(sql(i)) : i += 1 : End While
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                k = Kind.Ident
                While i < n AndAlso IsIdentChar(sql(i)) : i += 1 : End While
            ElseIf Char.IsDigit(c) Then
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
            Else
                i += 1
            End If
            toks.Add(New Token With {.Kind = k, .Start = start, .Length = i - start})
        End While
        Return toks
    End Function

    ''' <summary>PostgreSQL's folding of an unquoted name: ASCII letters to lower case.</summary>
    Public Function Fold(name As String) As String
        Dim sb As New StringBuilder(name.Length)
        For Each c In name
            sb.Append(If(c >= "A"c AndAlso c <= "Z"c, Char.ToLowerInvariant(c), c))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Adds each identifier of sql to names (folded -> spelling) unless already there.</summary>
    Public Sub AddNames(sql As String, names As Dictionary(Of String, String))
        For Each t In Scan(sql)
            If t.Kind = Kind.Ident Then
                Dim id = sql.Substring(t.Start, t.Length)
                names.TryAdd(Fold(id), id)
            End If
        Next
    End Sub

    ''' <summary>The name SQL Server would give a result column PostgreSQL named pgName.</summary>
    Public Function ColumnName(pgName As String, statementNames As Dictionary(Of String, String)) As String
        If pgName = "?column?" Then Return ""
        Dim spelled As String = Nothing
        If statementNames.TryGetValue(pgName, spelled) Then Return spelled
        If SchemaNames.TryGetValue(pgName, spelled) Then Return spelled
        Return pgName
    End Function

    Private ReadOnly VarcharType As New Regex("^\s*(n?varchar\s*\(\s*\d+\s*\))\s*$", RegexOptions.IgnoreCase)

    ''' <summary>CONVERT(varchar(n), x) -> CAST(x AS varchar(n)), outside literals and comments.</summary>
    Public Function RewriteConvert(sql As String) As String
        Dim from = 0
        Do
            Dim toks = Scan(sql)
            Dim done = True
            For i = 0 To toks.Count - 1
                Dim t = toks(i)
                If t.Start < from OrElse t.Kind <> Kind.Ident OrElse
                   Not sql.Substring(t.Start, t.Length).Equals("convert", StringComparison.OrdinalIgnoreCase) Then Continue For
                ' the opening parenthesis, then the type up to the first top-level comma, then x
                Dim j = i + 1
                While j < toks.Count AndAlso toks(j).Kind = Kind.Other AndAlso sql.Substring(toks(j).Start, toks(j).Length).Trim() = "" : j += 1 : End While
                If j >= toks.Count OrElse sql(toks(j).Start) <> "("c Then Continue For
                Dim open = toks(j).Start, comma = -1, close = -1, depth = 0
                For k = j To toks.Count - 1
                    If toks(k).Kind <> Kind.Other Then Continue For
                    Dim c = sql(toks(k).Start)
                    If c = "("c Then
                        depth += 1
                    ElseIf c = ")"c Then
                        depth -= 1
                        If depth = 0 Then close = toks(k).Start : Exit For
                    ElseIf c = ","c AndAlso depth = 1 AndAlso comma < 0 Then
                        comma = toks(k).Start
                    End If
                Next
                If comma < 0 OrElse close < 0 Then Continue For
                Dim m = VarcharType.Match(sql.Substring(open + 1, comma - open - 1))
                If Not m.Success Then Continue For
                Dim expr = sql.Substring(comma + 1, close - comma - 1)
                sql = sql.Substring(0, t.Start) & "CAST(" & expr & " AS " & m.Groups(1).Value & ")" & sql.Substring(close + 1)
                from = t.Start + 1
                done = False
                Exit For
            Next
            If done Then Return sql
        Loop
    End Function

    ''' <summary>Replaces each @name that matches a parameter (regardless of case) by @p{index};
    ''' used gets the indexes that occur.</summary>
    Public Function RewriteParams(sql As String, index As Dictionary(Of String, Integer), used As HashSet(Of Integer)) As String
        Dim sb As New StringBuilder(sql.Length)
        For Each t In Scan(sql)
            Dim piece = sql.Substring(t.Start, t.Length)
            Dim i As Integer
            If t.Kind = Kind.Param AndAlso index.TryGetValue(piece, i) Then
                sb.Append("@p").Append(i)
                used.Add(i)
            Else
                sb.Append(piece)
            End If
        Next
        Return sb.ToString()
    End Function
End Module
