' Part of the SQL Server stand-in (see Program.vb): splits T-SQL text outside its quoted strings,
' bracketed names and parentheses.
Imports System.Text
Imports System.Text.RegularExpressions

Public Module SqlText

    ''' <summary>
    ''' The batch's statements, split at the semicolons, without "--" comments.
    ''' </summary>
    Public Function SplitStatements(ByVal strBatch As String) As List(Of String)
        Dim sb As New StringBuilder
        Dim blnQuote As Boolean = False
        Dim i As Integer = 0
        While i < strBatch.Length
            Dim c As Char = strBatch(i)
            If c = "'"c Then blnQuote = Not blnQuote
            ' A "--" inside a [bracketed] name also starts a comment here, while SQL Server keeps
            ' it as part of the name.
            If Not blnQuote AndAlso c = "-"c AndAlso i + 1 < strBatch.Length AndAlso strBatch(i + 1) = "-"c Then
                While i < strBatch.Length AndAlso strBatch(i) <> vbLf
                    i += 1
                End While
                Continue While
            End If
            sb.Append(c)
            i += 1
        End While
        Dim alStatements As New List(Of String)
        For Each strStatement As String In SplitTopLevel(sb.ToString(), ";"c)
            If strStatement.Trim().Length > 0 Then alStatements.Add(strStatement.Trim())
        Next
        Return alStatements
    End Function

    ''' <summary>
    ''' For each character, whether it stands outside strings, [names] and parentheses.
    ''' </summary>
    Private Function TopLevelMask(ByVal s As String) As Boolean()
        Dim mask(s.Length) As Boolean
        Dim intDepth As Integer = 0
        Dim blnQuote As Boolean = False
        Dim blnBracket As Boolean = False
        For i As Integer = 0 To s.Length - 1
            Dim c As Char = s(i)
            If blnQuote Then
                If c = "'"c Then
                    If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
                        i += 1
                    Else
                        blnQuote = False
                    End If
                End If
            ElseIf blnBracket Then
                If c = "]"c Then blnBracket = False
            ElseIf c = "'"c Then
                blnQuote = True
            ElseIf c = "["c Then
                blnBracket = True
            ElseIf c = "("c Then
                intDepth += 1
            ElseIf c = ")"c Then
                intDepth -= 1
            Else
                mask(i) = intDepth = 0
            End If
        Next
        Return mask
    End Function

    Public Function SplitTopLevel(ByVal s As String, ByVal chSeparator As Char) As List(Of String)
        Dim mask() As Boolean = TopLevelMask(s)
        Dim alParts As New List(Of String)
        Dim intStart As Integer = 0
        For i As Integer = 0 To s.Length - 1
            If mask(i) AndAlso s(i) = chSeparator Then
                alParts.Add(s.Substring(intStart, i - intStart))
                intStart = i + 1
            End If
        Next
        alParts.Add(s.Substring(intStart))
        Return alParts
    End Function

    ''' <summary>
    ''' Where the keyword (words apart by any white space) first stands at the top level from
    ''' intStart on, or -1.
    ''' </summary>
    Public Function FindKeyword(ByVal s As String, ByVal strKeyword As String, ByVal intStart As Integer) As Integer
        Dim mask() As Boolean = TopLevelMask(s)
        For Each m As Match In Regex.Matches(s, "\b" & strKeyword.Replace(" ", "\s+") & "\b", RegexOptions.IgnoreCase)
            If m.Index >= intStart AndAlso mask(m.Index) Then Return m.Index
        Next
        Return -1
    End Function

    Public Function SplitOnKeyword(ByVal s As String, ByVal strKeyword As String) As List(Of String)
        Dim alParts As New List(Of String)
        Do
            Dim i As Integer = FindKeyword(s, strKeyword, 0)
            If i < 0 Then Exit Do
            alParts.Add(s.Substring(0, i))
            s = s.Substring(i + strKeyword.Length)
        Loop
        alParts.Add(s)
        Return alParts
    End Function

    Public Function FindOperator(ByVal s As String, ByVal strOperator As String) As Integer
        Dim mask() As Boolean = TopLevelMask(s)
        For i As Integer = 0 To s.Length - strOperator.Length
            If mask(i) AndAlso String.CompareOrdinal(s, i, strOperator, 0, strOperator.Length) = 0 Then Return i
        Next
        Return -1
    End Function

End Module
