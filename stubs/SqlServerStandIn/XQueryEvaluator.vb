' Part of the SQL Server stand-in (see Program.vb): the XQuery of the xml type's query(), exist()
' and value() methods. XPath 2.0 is evaluated by the XPath2 package; what SQL Server's XQuery has
' beyond it, and the queries here use, is done in this class: the prolog's namespace
' declarations, the predeclared xs prefix, direct element constructors with {...} enclosed
' expressions, the for ... return and if ... then ... else that hold them, and sql:column().
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports Wmhelp.XPath2

Public Class XQueryError
    Inherits Exception

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class

Public Class XQueryEvaluator

    Private Shared ReadOnly objEmpty As Object = XPath2Expression.Compile("()").Evaluate()
    Private ReadOnly nsManager As New XmlNamespaceManager(New NameTable())
    Private ReadOnly navDocument As XPathNavigator
    ''' <summary>While set, the query is only parsed, as SQL Server does before it runs it.</summary>
    Private blnParseOnly As Boolean

    Private Sub New(ByVal strXml As String)
        nsManager.AddNamespace("xs", "http://www.w3.org/2001/XMLSchema")
        Dim settings As New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment}
        navDocument = New XPathDocument(XmlReader.Create(New StringReader(strXml), settings)).CreateNavigator()
    End Sub

    ''' <summary>
    ''' The sequence that strQuery gives on the xml value strXml: nodes as XPathNavigator or
    ''' XElement, atomic values as themselves. sqlColumn gives the current row's value of a
    ''' "Table.Column" name, Nothing for NULL.
    ''' </summary>
    Public Shared Function Evaluate(ByVal strQuery As String, ByVal strXml As String, _
        ByVal sqlColumn As Func(Of String, Object)) As List(Of Object)
        Dim xq As New XQueryEvaluator(strXml)
        Dim vars As New Dictionary(Of XmlQualifiedName, Object)
        Dim strBody As String = strQuery
        Do
            ' Only "declare namespace" lines at the very start are taken from the prolog here. SQL
            ' Server's prolog also accepts "declare default element namespace". This loop stops at
            ' that line and leaves it in the body.
            Dim m As Match = Regex.Match(strBody, "^\s*declare\s+namespace\s+([\w.-]+)\s*=\s*(""[^""]*""|'[^']*')\s*;?")
            If Not m.Success Then Exit Do
            xq.nsManager.AddNamespace(m.Groups(1).Value, m.Groups(2).Value.Trim(""""c, "'"c))
            strBody = strBody.Substring(m.Length)
        Loop
        ' Only sql:column() is bound to a variable here. SQL Server's sql:variable() is not
        ' replaced and goes on to the XPath 2.0 parser unchanged.
        strBody = Regex.Replace(strBody, "sql:column\s*\(\s*(""[^""]*""|'[^']*')\s*\)", _
            Function(m As Match)
                Dim strVar As String = "sqlcolumn" & vars.Count
                Dim value As Object = sqlColumn(m.Groups(1).Value.Trim(""""c, "'"c))
                vars(New XmlQualifiedName(strVar)) = If(value Is Nothing, objEmpty, value)
                Return "$" & strVar
            End Function)
        Try
            xq.blnParseOnly = True
            xq.Eval(strBody, vars)
            xq.blnParseOnly = False
            Return xq.Eval(strBody, vars)
        Catch ex As XPath2Exception
            ' A syntax error's message lists every token it expected: keep its first and last lines
            Dim strLines() As String = ex.Message.Split(ControlChars.Lf)
            Throw New XQueryError(strLines(0).Trim() & If(strLines.Length > 1, " " & strLines(strLines.Length - 1).Trim(), ""))
        End Try
    End Function

    ''' <summary>
    ''' The text of a sequence as the xml type holds it.
    ''' </summary>
    Public Shared Function Serialize(ByVal items As List(Of Object)) As String
        Dim sb As New StringBuilder
        Dim blnAtomic As Boolean = False
        For Each item As Object In items
            If TypeOf item Is XPathNavigator Then
                sb.Append(CType(item, XPathNavigator).OuterXml)
                blnAtomic = False
            ElseIf TypeOf item Is XElement Then
                sb.Append(CType(item, XElement).ToString(SaveOptions.DisableFormatting))
                blnAtomic = False
            Else
                If blnAtomic Then sb.Append(" ")
                sb.Append(EscapeText(AtomicText(item)))
                blnAtomic = True
            End If
        Next
        Return sb.ToString()
    End Function

    Private Shared Function EscapeText(ByVal s As String) As String
        Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ''' <summary>
    ''' An item's string value: a node's text, an atomic value in its XML Schema form.
    ''' </summary>
    Public Shared Function AtomicText(ByVal item As Object) As String
        If TypeOf item Is XPathNavigator Then Return CType(item, XPathNavigator).Value
        If TypeOf item Is XElement Then Return CType(item, XElement).Value
        If TypeOf item Is Double Then Return XmlConvert.ToString(CDbl(item))
        If TypeOf item Is Decimal Then Return XmlConvert.ToString(CDec(item))
        If TypeOf item Is Boolean Then Return If(CBool(item), "true", "false")
        Return Convert.ToString(item, CultureInfo.InvariantCulture)
    End Function

    Private Function Eval(ByVal strExpr As String, ByVal vars As Dictionary(Of XmlQualifiedName, Object)) As List(Of Object)
        Dim s As String = strExpr.Trim()
        If Not HasConstructor(s) Then Return XPath(s, vars)

        If s.StartsWith("<") Then
            Dim intEnd As Integer
            Dim xe As XElement = Construct(s, 0, intEnd, vars)
            If s.Substring(intEnd).Trim().Length > 0 Then Throw New XQueryError("Syntax error near '" & s.Substring(intEnd).Trim() & "'")
            Return New List(Of Object) From {xe}
        End If

        ' Only the form "for $x in ... return ..." is handled. SQL Server's FLWOR also takes where
        ' and order by clauses. Here those clauses stay inside the in-expression and reach the
        ' XPath 2.0 parser.
        Dim m As Match = Regex.Match(s, "^for\s+\$([\w.-]+)\s+in\s")
        If m.Success Then
            Dim intReturn As Integer = FindTopLevel(s, "return", m.Length)
            If intReturn < 0 Then Throw New XQueryError("Syntax error: 'for' without 'return'")
            Dim items As New List(Of Object)
            If blnParseOnly Then items.AddRange(Eval(s.Substring(intReturn + 6), vars))
            For Each item As Object In Eval(s.Substring(m.Length, intReturn - m.Length), vars)
                Dim varsItem As New Dictionary(Of XmlQualifiedName, Object)(vars)
                varsItem(New XmlQualifiedName(m.Groups(1).Value)) = If(TypeOf item Is XElement, CType(item, XElement).CreateNavigator(), item)
                items.AddRange(Eval(s.Substring(intReturn + 6), varsItem))
            Next
            Return items
        End If

        If Regex.IsMatch(s, "^if\s*\(") Then
            Dim intOpen As Integer = s.IndexOf("("c)
            Dim intClose As Integer = MatchingClose(s, intOpen)
            Dim intThen As Integer = FindTopLevel(s, "then", intClose + 1)
            Dim intElse As Integer = FindTopLevel(s, "else", intClose + 1)
            If intThen < 0 OrElse intElse < intThen Then Throw New XQueryError("Syntax error: 'if' needs 'then' and 'else'")
            Dim items As List(Of Object) = XPath("boolean(" & s.Substring(intOpen + 1, intClose - intOpen - 1) & ")", vars)
            Dim blnCondition As Boolean = blnParseOnly OrElse CBool(items(0))
            If blnCondition Then items = Eval(s.Substring(intThen + 4, intElse - intThen - 4), vars)
            If blnParseOnly OrElse Not blnCondition Then items = Eval(s.Substring(intElse + 4), vars)
            Return items
        End If

        If s.StartsWith("(") AndAlso MatchingClose(s, 0) = s.Length - 1 Then Return Eval(s.Substring(1, s.Length - 2), vars)
        Throw New XQueryError("Syntax error near '" & s & "'")
    End Function

    Private Function XPath(ByVal s As String, ByVal vars As Dictionary(Of XmlQualifiedName, Object)) As List(Of Object)
        Dim items As New List(Of Object)
        Dim expr As XPath2Expression = XPath2Expression.Compile(s, nsManager)
        If blnParseOnly Then Return items
        Dim result As Object = expr.Evaluate(New NodeProvider(navDocument), vars)
        If TypeOf result Is XPath2NodeIterator Then
            For Each item As XPathItem In CType(result, XPath2NodeIterator)
                items.Add(If(item.IsNode, CType(CType(item, XPathNavigator).Clone(), Object), item.TypedValue))
            Next
        ElseIf result IsNot Nothing AndAlso TypeOf result IsNot Undefined Then
            items.Add(result)
        End If
        Return items
    End Function

    ''' <summary>
    ''' A direct element constructor starting at intStart: its name, then text, nested
    ''' constructors and {...} enclosed expressions up to its end tag. White space alone between
    ''' them is left out.
    ''' </summary>
    Private Function Construct(ByVal s As String, ByVal intStart As Integer, ByRef intEnd As Integer, _
        ByVal vars As Dictionary(Of XmlQualifiedName, Object)) As XElement
        ' A start tag may hold a name only. An attribute in a direct constructor, such as <Item
        ' id="{$x}">, fails here as a syntax error, while SQL Server accepts attributes in direct
        ' element constructors.
        Dim m As Match = Regex.Match(s.Substring(intStart), "^<([\w.-]+(:[\w.-]+)?)\s*(/?)>")
        If Not m.Success Then Throw New XQueryError("Syntax error in the element constructor near '" & s.Substring(intStart) & "'")
        Dim xe As New XElement(ElementName(m.Groups(1).Value))
        Dim i As Integer = intStart + m.Length
        If m.Groups(3).Value = "/" Then
            intEnd = i
            Return xe
        End If
        Dim sbText As New StringBuilder
        Do
            If i >= s.Length Then Throw New XQueryError("The element <" & m.Groups(1).Value & "> has no end tag")
            Dim c As Char = s(i)
            If c = "{"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "{"c Then
                sbText.Append("{"c)
                i += 2
            ElseIf c = "{"c OrElse c = "<"c Then
                AddText(xe, sbText)
                If c = "{"c Then
                    Dim intClose As Integer = MatchingClose(s, i)
                    AddItems(xe, Eval(s.Substring(i + 1, intClose - i - 1), vars))
                    i = intClose + 1
                ElseIf i + 1 < s.Length AndAlso s(i + 1) = "/"c Then
                    Dim mEnd As Match = Regex.Match(s.Substring(i), "^</([\w.-]+(:[\w.-]+)?)\s*>")
                    If Not mEnd.Success OrElse mEnd.Groups(1).Value <> m.Groups(1).Value Then
                        Throw New XQueryError("The end tag doesn't match <" & m.Groups(1).Value & ">")
                    End If
                    intEnd = i + mEnd.Length
                    Return xe
                Else
                    xe.Add(Construct(s, i, i, vars))
                End If
            Else
                sbText.Append(c)
                i += 1
            End If
        Loop
    End Function

    Private Function ElementName(ByVal strQName As String) As XName
        Dim intColon As Integer = strQName.IndexOf(":"c)
        If intColon < 0 Then Return XName.Get(strQName)
        Dim strNamespace As String = nsManager.LookupNamespace(strQName.Substring(0, intColon))
        If strNamespace Is Nothing Then Throw New XQueryError("The namespace prefix '" & strQName.Substring(0, intColon) & "' is not declared")
        Return XName.Get(strQName.Substring(intColon + 1), strNamespace)
    End Function

    Private Shared Sub AddText(ByVal xe As XElement, ByVal sbText As StringBuilder)
        If sbText.ToString().Trim().Length > 0 Then xe.Add(New XText(WebUtility.HtmlDecode(sbText.ToString())))
        sbText.Length = 0
    End Sub

    ''' <summary>
    ''' An enclosed expression's items as content: nodes are copied, attributes become the
    ''' element's, atomic values become text with a space between neighbours.
    ''' </summary>
    Private Shared Sub AddItems(ByVal xe As XElement, ByVal items As List(Of Object))
        Dim alAtomic As New List(Of String)
        For Each item As Object In items
            If TypeOf item Is XPathNavigator OrElse TypeOf item Is XElement Then
                If alAtomic.Count > 0 Then xe.Add(New XText(String.Join(" ", alAtomic)))
                alAtomic.Clear()
                If TypeOf item Is XElement Then
                    xe.Add(item)
                Else
                    Dim nav As XPathNavigator = CType(item, XPathNavigator)
                    Select Case nav.NodeType
                        Case XPathNodeType.Attribute : xe.SetAttributeValue(XName.Get(nav.LocalName, nav.NamespaceURI), nav.Value)
                        Case XPathNodeType.Element : xe.Add(XElement.Load(nav.ReadSubtree()))
                        Case XPathNodeType.Root
                            For Each xn As XNode In XDocument.Load(nav.ReadSubtree()).Nodes()
                                xe.Add(xn)
                            Next
                        Case Else : xe.Add(New XText(nav.Value))
                    End Select
                End If
            Else
                alAtomic.Add(AtomicText(item))
            End If
        Next
        If alAtomic.Count > 0 Then xe.Add(New XText(String.Join(" ", alAtomic)))
    End Sub

    ''' <summary>
    ''' Whether the text holds a direct element constructor: a '<' followed by a name, outside
    ''' string literals.
    ''' </summary>
    Private Shared Function HasConstructor(ByVal s As String) As Boolean
        Dim chQuote As Char = Nothing
        For i As Integer = 0 To s.Length - 2
            If chQuote <> Nothing Then
                If s(i) = chQuote Then chQuote = Nothing
            ElseIf s(i) = """"c OrElse s(i) = "'"c Then
                chQuote = s(i)
            ElseIf s(i) = "<"c AndAlso (Char.IsLetter(s(i + 1)) OrElse s(i + 1) = "_"c) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The index of the bracket, brace or parenthesis that closes the one at intOpen.
    ''' </summary>
    Private Shared Function MatchingClose(ByVal s As String, ByVal intOpen As Integer) As Integer
        Dim intDepth As Integer = 0
        Dim chQuote As Char = Nothing
        For i As Integer = intOpen To s.Length - 1
            Dim c As Char = s(i)
            If chQuote <> Nothing Then
                If c = chQuote Then chQuote = Nothing
            ElseIf c = """"c OrElse c = "'"c Then
                chQuote = c
            ElseIf c = "("c OrElse c = "{"c OrElse c = "["c Then
                intDepth += 1
            ElseIf c = ")"c OrElse c = "}"c OrElse c = "]"c Then
                intDepth -= 1
                If intDepth = 0 Then Return i
            End If
        Next
        Throw New XQueryError("Syntax error: '" & s(intOpen) & "' is not closed")
    End Function

    ''' <summary>
    ''' Where the keyword stands outside strings, brackets and element constructors, or -1.
    ''' </summary>
    Private Shared Function FindTopLevel(ByVal s As String, ByVal strWord As String, ByVal intStart As Integer) As Integer
        Dim intDepth As Integer = 0
        Dim intElements As Integer = 0
        Dim chQuote As Char = Nothing
        Dim i As Integer = intStart
        While i < s.Length
            Dim c As Char = s(i)
            If chQuote <> Nothing Then
                If c = chQuote Then chQuote = Nothing
            ElseIf c = """"c OrElse c = "'"c Then
                chQuote = c
            ElseIf c = "("c OrElse c = "{"c OrElse c = "["c Then
                intDepth += 1
            ElseIf c = ")"c OrElse c = "}"c OrElse c = "]"c Then
                intDepth -= 1
            ElseIf c = "<"c AndAlso i + 1 < s.Length AndAlso (Char.IsLetter(s(i + 1)) OrElse s(i + 1) = "/"c) Then
                Dim intClose As Integer = s.IndexOf(">"c, i)
                If intClose < 0 Then Return -1
                If s(i + 1) = "/"c Then
                    intElements -= 1
                ElseIf s(intClose - 1) <> "/"c Then
                    intElements += 1
                End If
                i = intClose
            ElseIf intDepth = 0 AndAlso intElements = 0 AndAlso String.CompareOrdinal(s, i, strWord, 0, strWord.Length) = 0 _
                AndAlso (i = 0 OrElse Not Char.IsLetterOrDigit(s(i - 1))) _
                AndAlso (i + strWord.Length >= s.Length OrElse Not Char.IsLetterOrDigit(s(i + strWord.Length))) Then
                Return i
            End If
            i += 1
        End While
        Return -1
    End Function

End Class
