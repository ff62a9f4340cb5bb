' Stand-in for SQL Server: the T-SQL that the library uses and SQLite lacks, rewritten for SQLite.

''' <summary>
''' Translates if exists ... else, the old outer join x.col*=y.col, datediff(minute, a, b) and
''' dbo.offsetdate(n), and nothing more. Datetimes are 'yyyy-MM-dd HH:mm:ss' text.
''' </summary>
Public Module SqlTranslator

    Private ReadOnly OuterJoin As New Regex("(\w+\.\w+)\s*\*=\s*((\w+)\.\w+)")

    ''' <summary>Splits "if exists (condition) whenTrue else whenFalse"; False for any other SQL.</summary>
    Public Function SplitIfExists(ByVal sql As String, ByRef condition As String, ByRef whenTrue As String, _
                                  ByRef whenFalse As String) As Boolean
        Dim m As Match = Regex.Match(sql, "^\s*if\s+exists\s*\(", RegexOptions.IgnoreCase)
        If Not m.Success Then Return False
        Dim close As Integer = CloseParen(sql, m.Length - 1)
        condition = sql.Substring(m.Length, close - m.Length)
        Dim rest As String = sql.Substring(close + 1)
        For Each word As Match In Regex.Matches(rest, "\belse\b", RegexOptions.IgnoreCase)
            If Depth(rest, word.Index) = 0 Then
                whenTrue = rest.Substring(0, word.Index)
                whenFalse = rest.Substring(word.Index + word.Length)
                Return True
            End If
        Next
        Return False
    End Function

    Public Function ToSqlite(ByVal sql As String) As String
        sql = ReplaceCalls(sql, "dbo\.offsetdate", _
                           Function(args) "datetime('now','localtime','" & CInt(args(0)) & " hours')")
        sql = ReplaceCalls(sql, "datediff", AddressOf MinutesCrossed)
        Dim parts As String() = Regex.Split(sql, "(\bunion\s+all\b|\bunion\b)", RegexOptions.IgnoreCase)
        For i As Integer = 0 To parts.Length - 1 Step 2
            parts(i) = LeftJoins(parts(i))
        Next
        Return String.Join("", parts)
    End Function

    ''' <summary>datediff(minute, a, b): the minute boundaries crossed from a to b.</summary>
    Private Function MinutesCrossed(ByVal args As List(Of String)) As String
        If Not args(0).Trim().Equals("minute", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("datediff(" & args(0).Trim() & ", ...) is not supported.")
        End If
        Return "(cast(strftime('%s'," & args(2) & ") as integer)/60 - cast(strftime('%s'," & args(1) & ") as integer)/60)"
    End Function

    ''' <summary>
    ''' In one select, each x.col*=y.col takes y's table out of the from list and joins it as
    ''' LEFT JOIN table ON x.col=y.col; the condition itself becomes 1=1.
    ''' </summary>
    Private Function LeftJoins(ByVal part As String) As String
        Dim joins As MatchCollection = OuterJoin.Matches(part)
        If joins.Count = 0 Then Return part
        part = OuterJoin.Replace(part, "1=1")
        Dim from As Group = Regex.Match(part, "\bfrom\b(.*?)\bwhere\b", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1)
        Dim tables As List(Of String) = from.Value.Split(","c).Select(Function(t) t.Trim()).ToList()
        Dim joined As String = ""
        For Each j As Match In joins
            Dim tableAlias As String = j.Groups(3).Value
            Dim table As String = tables.First(Function(t) Regex.Split(t, "\s+").Last() = tableAlias)
            tables.Remove(table)
            joined &= " LEFT JOIN " & table & " ON " & j.Groups(1).Value & "=" & j.Groups(2).Value
        Next
        Return part.Substring(0, from.Index) & " " & String.Join(", ", tables) & joined & " " & _
               part.Substring(from.Index + from.Length)
    End Function

    ''' <summary>Replaces each call name(args) with what replacement makes of its arguments.</summary>
    Private Function ReplaceCalls(ByVal sql As String, ByVal name As String, _
                                  ByVal replacement As Func(Of List(Of String), String)) As String
        Dim m As Match = Regex.Match(sql, "\b" & name & "\s*\(", RegexOptions.IgnoreCase)
        Do While m.Success
            Dim close As Integer = CloseParen(sql, m.Index + m.Length - 1)
            Dim inner As String = sql.Substring(m.Index + m.Length, close - m.Index - m.Length)
            Dim args As New List(Of String)
            Dim start As Integer = 0
            For i As Integer = 0 To inner.Length - 1
                If inner(i) = ","c AndAlso Depth(inner, i) = 0 Then
                    args.Add(inner.Substring(start, i - start))
                    start = i + 1
                End If
            Next
            args.Add(inner.Substring(start))
            sql = sql.Substring(0, m.Index) & replacement(args) & sql.Substring(close + 1)
            m = Regex.Match(sql, "\b" & name & "\s*\(", RegexOptions.IgnoreCase)
        Loop
        Return sql
    End Function

    ''' <summary>The nesting depth of parentheses before index, or -1 inside quoted text.</summary>
    Private Function Depth(ByVal sql As String, ByVal index As Integer) As Integer
        Dim level As Integer = 0
        Dim quoted As Boolean = False
        For i As Integer = 0 To index - 1
            If sql(i) = "'"c Then
                quoted = Not quoted
            ElseIf Not quoted And sql(i) = "("c Then
                level += 1
            ElseIf Not quoted And sql(i) = ")"c Then
                level -= 1
            End If
        Next
        Return If(quoted, -1, level)
    End Function

    ''' <summary>The index of the parenthesis that closes the one at open.</summary>
    Private Function CloseParen(ByVal sql As String, ByVal open As Integer) As Integer
        Dim level As Integer = Depth(sql, open)
        For i As Integer = open + 1 To sql.Length - 1
            If sql(i) = ")"c AndAlso Depth(sql, i) = level + 1 Then Return i
        Next
        Throw New FormatException("Unbalanced parentheses.")
    End Function

End Module
