' Part of the SQL Server stand-in (see Program.vb): the Northwind data and the statements that the
' XQuery programs send, each computed from the data. Any other statement is answered with an error.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Schema

Public Class ResultColumn
    Public Name As String
    Public SqlType As String

    Public Sub New(ByVal strName As String, ByVal strType As String)
        Name = strName
        SqlType = strType
    End Sub
End Class

''' <summary>
''' What one statement gives back: a result set, a row count (-1 for none) or an error.
''' </summary>
Public Class SqlResult
    Public Columns As List(Of ResultColumn)
    Public Rows As New List(Of Object())
    Public Count As Integer = -1
    Public ErrorMessage As String
End Class

Public Class SqlError
    Inherits Exception

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class

Public Class TableColumn
    Public Name As String
    Public SqlType As String
    ''' <summary>The XML schema collection of a typed xml column.</summary>
    Public Collection As String
End Class

Public Class Table
    Public Name As String
    Public ObjectId As Integer
    Public Columns As New List(Of TableColumn)
    Public Rows As New List(Of Object())

    Public Function ColumnIndex(ByVal strName As String) As Integer
        Return Columns.FindIndex(Function(c) String.Equals(c.Name, strName, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

Public Class XmlIndex
    Public Name As String
    Public Column As String
    ''' <summary>PRIMARY, PATH, VALUE or PROPERTY</summary>
    Public Kind As String
End Class

''' <summary>
''' A value with its SQL type, as an expression gives it.
''' </summary>
Public Class TypedValue
    Public Value As Object
    Public SqlType As String

    Public Sub New(ByVal objValue As Object, ByVal strType As String)
        Value = objValue
        SqlType = strType
    End Sub

    Public ReadOnly Property IsNull() As Boolean
        Get
            Return Value Is Nothing OrElse Value Is DBNull.Value
        End Get
    End Property
End Class

Public Class Database

    Private Const RX As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private ReadOnly dicTables As New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Each collection's schemas, one xs:schema element's text each.</summary>
    Private ReadOnly dicCollections As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly alIndexes As New List(Of XmlIndex)

    Public Sub New(ByVal strDataFile As String)
        Dim intObjectId As Integer = 2000
        For Each xeTable As XElement In XDocument.Load(strDataFile).Root.Elements("Table")
            Dim tbl As New Table With {.Name = xeTable.@Name, .ObjectId = intObjectId}
            intObjectId += 16
            For Each xeCol As XElement In xeTable.Elements("Column")
                tbl.Columns.Add(New TableColumn With {.Name = xeCol.@Name, .SqlType = xeCol.@Type})
            Next
            For Each xeRow As XElement In xeTable.Elements("Row")
                Dim row(tbl.Columns.Count - 1) As Object
                For i As Integer = 0 To tbl.Columns.Count - 1
                    Dim xa As XAttribute = xeRow.Attribute(tbl.Columns(i).Name)
                    row(i) = If(xa Is Nothing, DBNull.Value, ParseValue(xa.Value, tbl.Columns(i).SqlType))
                Next
                tbl.Rows.Add(row)
            Next
            dicTables(tbl.Name) = tbl
        Next
    End Sub

    Private Shared Function ParseValue(ByVal s As String, ByVal strType As String) As Object
        Dim ci As CultureInfo = CultureInfo.InvariantCulture
        Select Case strType
            Case "int" : Return Integer.Parse(s, ci)
            Case "smallint" : Return Short.Parse(s, ci)
            Case "money" : Return Decimal.Parse(s, ci)
            Case "real" : Return Single.Parse(s, ci)
            Case "datetime" : Return DateTime.Parse(s, ci)
            Case "float" : Return Double.Parse(s, ci)
            Case "bit" : Return s = "1" OrElse s = "true"
            Case Else : Return s
        End Select
    End Function

    ''' <summary>
    ''' Runs a batch, statement by statement; an error ends only its own statement.
    ''' </summary>
    Public Function Execute(ByVal strBatch As String, ByVal dicParams As Dictionary(Of String, Object)) As List(Of SqlResult)
        Dim results As New List(Of SqlResult)
        Dim vars As New Dictionary(Of String, TypedValue)(StringComparer.OrdinalIgnoreCase)
        For Each kv As KeyValuePair(Of String, Object) In dicParams
            vars(kv.Key) = New TypedValue(kv.Value, If(TypeOf kv.Value Is Integer, "int", "nvarchar"))
        Next
        SyncLock Me
            For Each strStatement As String In SqlText.SplitStatements(strBatch)
                Try
                    Dim res As SqlResult = ExecuteStatement(strStatement, vars)
                    If res IsNot Nothing Then results.Add(res)
                Catch ex As SqlError
                    results.Add(New SqlResult With {.ErrorMessage = ex.Message})
                End Try
            Next
        End SyncLock
        Return results
    End Function

    Private Function ExecuteStatement(ByVal s As String, ByVal vars As Dictionary(Of String, TypedValue)) As SqlResult
        Dim m As Match
        ' DBCC CLEANTABLE is accepted and answered with an empty result, but nothing is reclaimed
        ' here; SQL Server reclaims the space left by dropped variable-length columns.
        If Regex.IsMatch(s, "^DBCC\s+CLEANTABLE\s*\(", RX) Then Return New SqlResult

        ' Only one variable with a one-word type and no initial value is declared here, so a type
        ' with a length such as nvarchar(50) reaches the unknown-statement error, although SQL
        ' Server accepts it.
        m = Regex.Match(s, "^DECLARE\s+(@\w+)\s+(\w+)$", RX)
        If m.Success Then
            vars(m.Groups(1).Value) = New TypedValue(DBNull.Value, m.Groups(2).Value.ToLowerInvariant())
            Return Nothing
        End If

        ' SET takes only a parenthesized subquery here, and when that returns several rows the
        ' first row's first value is kept, where SQL Server raises an error for a subquery that
        ' returns more than one value.
        m = Regex.Match(s, "^SET\s+(@\w+)\s*=\s*\((.*)\)$", RX)
        If m.Success Then
            Dim res As SqlResult = ExecuteSelect(m.Groups(2).Value, vars)
            Dim objValue As Object = If(res.Rows.Count > 0, res.Rows(0)(0), DBNull.Value)
            vars(m.Groups(1).Value) = New TypedValue(objValue, res.Columns(0).SqlType)
            Return Nothing
        End If

        m = Regex.Match(s, "^ALTER\s+TABLE\s+(\w+)\s+ADD\s+(.*)$", RX)
        If m.Success Then
            AddColumns(GetTable(m.Groups(1).Value), m.Groups(2).Value)
            Return New SqlResult
        End If

        m = Regex.Match(s, "^ALTER\s+TABLE\s+(\w+)\s+DROP\s+COLUMN\s+(\w+)$", RX)
        If m.Success Then
            DropColumn(GetTable(m.Groups(1).Value), m.Groups(2).Value)
            Return New SqlResult
        End If

        m = Regex.Match(s, "^CREATE\s+XML\s+SCHEMA\s+COLLECTION\s+(\w+)\s+AS\s+N?'(.*)'$", RX)
        If m.Success Then
            CreateCollection(m.Groups(1).Value, m.Groups(2).Value.Replace("''", "'"))
            Return New SqlResult
        End If

        m = Regex.Match(s, "^DROP\s+XML\s+SCHEMA\s+COLLECTION\s+(\w+)$", RX)
        If m.Success Then
            DropCollection(m.Groups(1).Value)
            Return New SqlResult
        End If

        m = Regex.Match(s, "^CREATE\s+(PRIMARY\s+)?XML\s+INDEX\s+(\w+)\s+ON\s+(\w+)\s*\(\s*(\w+)\s*\)" & _
            "(\s+USING\s+XML\s+INDEX\s+(\w+)\s+FOR\s+(PATH|VALUE|PROPERTY))?$", RX)
        If m.Success AndAlso (m.Groups(1).Success Xor m.Groups(5).Success) Then
            CreateIndex(GetTable(m.Groups(3).Value), m.Groups(2).Value, m.Groups(4).Value, _
                If(m.Groups(1).Success, "PRIMARY", m.Groups(7).Value.ToUpperInvariant()), m.Groups(6).Value)
            Return New SqlResult
        End If

        m = Regex.Match(s, "^DROP\s+INDEX\s+(\w+)\s+ON\s+(\w+)$", RX)
        If m.Success Then
            DropIndex(GetTable(m.Groups(2).Value), m.Groups(1).Value)
            Return New SqlResult
        End If

        If Regex.IsMatch(s, "^SELECT\s+name\s+FROM\s+sys\.indexes\s+WHERE\s+type_desc\s*=\s*'XML'$", RX) Then
            Dim res As New SqlResult With {.Columns = New List(Of ResultColumn) From {New ResultColumn("name", "nvarchar")}}
            For Each idx As XmlIndex In alIndexes
                res.Rows.Add(New Object() {idx.Name})
            Next
            Return res
        End If

        m = Regex.Match(s, "^SELECT\s+object_id\s+FROM\s+sys\.objects\s+WHERE\s+name\s*=\s*'([^']*)'$", RX)
        If m.Success Then
            Dim res As New SqlResult With {.Columns = New List(Of ResultColumn) From {New ResultColumn("object_id", "int")}}
            If dicTables.ContainsKey(m.Groups(1).Value) Then res.Rows.Add(New Object() {dicTables(m.Groups(1).Value).ObjectId})
            Return res
        End If

        m = Regex.Match(s, "^SELECT\s+ix\.name\s*,\s*dm\.index_type_desc\s*,\s*dm\.page_count\s*,\s*" & _
            "dm\.avg_fragmentation_in_percent\s+FROM\s+sys\.dm_db_index_physical_stats\s*\(\s*DB_ID\(\)\s*,\s*(\d+)\s*," & _
            "\s*NULL\s*,\s*NULL\s*,\s*'LIMITED'\s*\)\s+AS\s+dm\s+INNER\s+JOIN\s+sys\.indexes\s+ix\s+ON\s+.*ORDER\s+BY\s+ix\.index_id$", RX)
        If m.Success Then Return IndexStats(TableById(CInt(m.Groups(1).Value)), False)

        m = Regex.Match(s, "^SELECT\s+\*\s+FROM\s+sys\.dm_db_index_physical_stats\s*\(\s*'(\w+)'\s*,\s*'\*'\s*,\s*DEFAULT\s*,\s*'DETAILED'\s*\)$", RX)
        If m.Success Then Return IndexStats(GetTable(m.Groups(1).Value), True)

        m = Regex.Match(s, "^SELECT\s+xml_schema_namespace\s*\(\s*N'(\w+)'\s*,\s*N'(\w+)'\s*\)" & _
            "(\.query\s*\(\s*'/xs:schema\[@targetNamespace=""([^""]*)""\]'\s*\))?$", RX)
        ' The first argument of xml_schema_namespace, the relational schema name, is matched but
        ' ignored here; SQL Server looks the collection up within that schema.
        If m.Success Then Return SchemaNamespace(m.Groups(2).Value, If(m.Groups(3).Success, m.Groups(4).Value, Nothing))

        ' UPDATE here sets one column and needs a WHERE clause: with no WHERE the statement is
        ' unknown, and a second assignment ends up inside the value expression and fails, while
        ' SQL Server accepts both.
        m = Regex.Match(s, "^UPDATE\s+(\w+)\s+SET\s+(\w+)\s*=\s*(.+?)\s+WHERE\s+(.+)$", RX)
        If m.Success Then Return Update(GetTable(m.Groups(1).Value), m.Groups(2).Value, m.Groups(3).Value, m.Groups(4).Value, vars)

        If Regex.IsMatch(s, "^SELECT\s", RX) Then Return ExecuteSelect(s, vars)

        Throw New SqlError("The SQL Server stand-in doesn't know this statement: " & s)
    End Function

    Private Function GetTable(ByVal strName As String) As Table
        strName = strName.Trim("["c, "]"c)
        If Not dicTables.ContainsKey(strName) Then Throw New SqlError("Invalid object name '" & strName & "'.")
        Return dicTables(strName)
    End Function

    Private Function TableById(ByVal intId As Integer) As Table
        For Each tbl As Table In dicTables.Values
            If tbl.ObjectId = intId Then Return tbl
        Next
        Throw New SqlError("Invalid object id " & intId & ".")
    End Function

#Region " xml columns and schema collections "

    Private Sub AddColumns(ByVal tbl As Table, ByVal strDefs As String)
        Dim alNew As New List(Of TableColumn)
        For Each strDef As String In SqlText.SplitTopLevel(strDefs, ","c)
            ' Only untyped xml columns, or xml(DOCUMENT collection) columns, that allow NULL are
            ' added here; SQL Server also takes xml(collection) and xml(CONTENT collection), which
            ' accept fragments, as well as any other column type.
            Dim m As Match = Regex.Match(strDef.Trim(), "^(\w+)\s+xml(\s*\(\s*DOCUMENT\s+(\w+)\s*\))?\s+NULL$", RX)
            If Not m.Success Then Throw New SqlError("The SQL Server stand-in adds only nullable xml columns: " & strDef)
            Dim strName As String = m.Groups(1).Value
            If tbl.ColumnIndex(strName) >= 0 OrElse alNew.Exists(Function(c) c.Name = strName) Then
                Throw New SqlError("Column names in each table must be unique. Column name '" & strName & _
                    "' in table '" & tbl.Name & "' is specified more than once.")
            End If
            Dim strColl As String = Nothing
            If m.Groups(2).Success Then
                strColl = m.Groups(3).Value
                If Not dicCollections.ContainsKey(strColl) Then
                    Throw New SqlError("Cannot find the XML schema collection '" & strColl & _
                        "', because it does not exist or you do not have permission.")
                End If
            End If
            alNew.Add(New TableColumn With {.Name = strName, .SqlType = "xml", .Collection = strColl})
        Next
        For Each col As TableColumn In alNew
            tbl.Columns.Add(col)
            For i As Integer = 0 To tbl.Rows.Count - 1
                Dim row() As Object = tbl.Rows(i)
                ReDim Preserve row(tbl.Columns.Count - 1)
                row(row.Length - 1) = DBNull.Value
                tbl.Rows(i) = row
            Next
        Next
    End Sub

    Private Sub DropColumn(ByVal tbl As Table, ByVal strName As String)
        Dim intCol As Integer = tbl.ColumnIndex(strName)
        If intCol < 0 Then
            Throw New SqlError("ALTER TABLE DROP COLUMN failed because column '" & strName & _
                "' does not exist in table '" & tbl.Name & "'.")
        End If
        Dim idx As XmlIndex = alIndexes.Find(Function(x) String.Equals(x.Column, strName, StringComparison.OrdinalIgnoreCase))
        If idx IsNot Nothing Then
            Throw New SqlError("The index '" & idx.Name & "' is dependent on column '" & strName & "'." & vbCrLf & _
                "ALTER TABLE DROP COLUMN " & strName & " failed because one or more objects access this column.")
        End If
        tbl.Columns.RemoveAt(intCol)
        For i As Integer = 0 To tbl.Rows.Count - 1
            Dim alRow As New List(Of Object)(tbl.Rows(i))
            alRow.RemoveAt(intCol)
            tbl.Rows(i) = alRow.ToArray()
        Next
    End Sub

    Private Sub CreateCollection(ByVal strName As String, ByVal strSchemas As String)
        If dicCollections.ContainsKey(strName) Then
            Throw New SqlError("There is already an XML schema collection named '" & strName & "' in the current database.")
        End If
        Dim alSchemas As New List(Of String)
        Try
            Dim settings As New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment, .IgnoreComments = True, .IgnoreWhitespace = True}
            Using r As XmlReader = XmlReader.Create(New StringReader(strSchemas), settings)
                r.MoveToContent()
                While Not r.EOF
                    If r.NodeType = XmlNodeType.Element Then
                        alSchemas.Add(XNode.ReadFrom(r).ToString(SaveOptions.DisableFormatting))
                    Else
                        r.Read()
                    End If
                End While
            End Using
            CompileSchemas(alSchemas)
        Catch ex As XmlException
            Throw New SqlError("XML parsing: " & ex.Message)
        Catch ex As XmlSchemaException
            Throw New SqlError("Invalid XML schema: " & ex.Message)
        End Try
        If alSchemas.Count = 0 Then Throw New SqlError("The XML schema collection '" & strName & "' holds no schema.")
        dicCollections(strName) = alSchemas
    End Sub

    Private Shared Function CompileSchemas(ByVal alSchemas As List(Of String)) As XmlSchemaSet
        Dim set1 As New XmlSchemaSet With {.XmlResolver = Nothing}
        For Each strSchema As String In alSchemas
            set1.Add(XmlSchema.Read(New StringReader(strSchema), Nothing))
        Next
        set1.Compile()
        Return set1
    End Function

    Private Sub DropCollection(ByVal strName As String)
        If Not dicCollections.ContainsKey(strName) Then
            Throw New SqlError("Cannot drop the XML schema collection '" & strName & _
                "', because it does not exist or you do not have permission.")
        End If
        For Each tbl As Table In dicTables.Values
            If tbl.Columns.Exists(Function(c) String.Equals(c.Collection, strName, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SqlError("Specified collection '" & strName & "' cannot be dropped because it is used by object 'dbo." & tbl.Name & "'.")
            End If
        Next
        dicCollections.Remove(strName)
    End Sub

    ''' <summary>
    ''' The collection's schemas, or only those with the given target namespace, as one xml value.
    ''' </summary>
    Private Function SchemaNamespace(ByVal strName As String, ByVal strNamespace As String) As SqlResult
        If Not dicCollections.ContainsKey(strName) Then
            Throw New SqlError("Collection specified does not exist in metadata : '" & strName & "'")
        End If
        Dim sb As New StringBuilder
        For Each strSchema As String In dicCollections(strName)
            Dim strTarget As String = If(XElement.Parse(strSchema).@targetNamespace, "")
            If strNamespace Is Nothing OrElse strTarget = strNamespace Then sb.Append(strSchema)
        Next
        Dim res As New SqlResult With {.Columns = New List(Of ResultColumn) From {New ResultColumn("", "xml")}}
        res.Rows.Add(New Object() {sb.ToString()})
        Return res
    End Function

    ''' <summary>
    ''' Checks a value for an xml column and returns it as the column stores it: without its XML
    ''' declaration and white space between elements. A typed column takes only a document that its
    ''' collection validates.
    ''' </summary>
    Private Function ToXmlValue(ByVal col As TableColumn, ByVal value As TypedValue) As Object
        If value.IsNull Then Return DBNull.Value
        Dim settings As New XmlReaderSettings With {.IgnoreWhitespace = True, .XmlResolver = Nothing}
        If col.Collection Is Nothing Then
            settings.ConformanceLevel = ConformanceLevel.Fragment
        Else
            settings.ConformanceLevel = ConformanceLevel.Document
            settings.Schemas = CompileSchemas(dicCollections(col.Collection))
            settings.ValidationType = ValidationType.Schema
            settings.ValidationFlags = settings.ValidationFlags Or XmlSchemaValidationFlags.ReportValidationWarnings
            AddHandler settings.ValidationEventHandler, _
                Sub(sender As Object, e As ValidationEventArgs)
                    Throw New SqlError("XML Validation: " & e.Message)
                End Sub
        End If
        Dim sb As New StringBuilder
        Try
            Using r As XmlReader = XmlReader.Create(New StringReader(CStr(value.Value)), settings)
                Using w As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With { _
                    .OmitXmlDeclaration = True, .ConformanceLevel = ConformanceLevel.Fragment})
                    r.Read()
                    While Not r.EOF
                        If r.NodeType = XmlNodeType.XmlDeclaration Then
                            r.Read()
                        Else
                            w.WriteNode(r, False)
                        End If
                    End While
                End Using
            End Using
        Catch ex As XmlException
            If col.Collection IsNot Nothing Then Throw New SqlError("XML Validation: " & ex.Message)
            Throw New SqlError("XML parsing: " & ex.Message)
        End Try
        Return sb.ToString()
    End Function

#End Region

#Region " XML indexes "

    Private Sub CreateIndex(ByVal tbl As Table, ByVal strName As String, ByVal strCol As String, _
        ByVal strKind As String, ByVal strPrimary As String)
        ' Index names are checked against those on all tables here, while SQL Server requires them
        ' to be unique only within one table.
        If alIndexes.Exists(Function(x) String.Equals(x.Name, strName, StringComparison.OrdinalIgnoreCase)) Then
            Throw New SqlError("The operation failed because an index or statistics with name '" & strName & _
                "' already exists on table '" & tbl.Name & "'.")
        End If
        Dim intCol As Integer = tbl.ColumnIndex(strCol)
        If intCol < 0 OrElse tbl.Columns(intCol).SqlType <> "xml" Then
            Throw New SqlError("Column '" & strCol & "' in table '" & tbl.Name & "' is not of type xml.")
        End If
        If strKind <> "PRIMARY" AndAlso Not alIndexes.Exists(Function(x) x.Kind = "PRIMARY" AndAlso _
            String.Equals(x.Name, strPrimary, StringComparison.OrdinalIgnoreCase) AndAlso _
            String.Equals(x.Column, strCol, StringComparison.OrdinalIgnoreCase)) Then
            Throw New SqlError("Cannot find the primary XML index '" & strPrimary & "' on column '" & strCol & "'.")
        End If
        alIndexes.Add(New XmlIndex With {.Name = strName, .Column = tbl.Columns(intCol).Name, .Kind = strKind})
    End Sub

    Private Sub DropIndex(ByVal tbl As Table, ByVal strName As String)
        Dim idx As XmlIndex = alIndexes.Find(Function(x) String.Equals(x.Name, strName, StringComparison.OrdinalIgnoreCase))
        If idx Is Nothing Then
            Throw New SqlError("Cannot drop the index '" & tbl.Name & "." & strName & _
                "', because it does not exist or you do not have permission.")
        End If
        ' Dropping a primary XML index drops the secondary indexes built on it.
        If idx.Kind = "PRIMARY" Then alIndexes.RemoveAll(Function(x) x.Column = idx.Column)
        alIndexes.Remove(idx)
    End Sub

    ''' <summary>
    ''' One row per index of the table: its clustered key, then each XML index whose column holds a
    ''' document. Page counts come from the size of the stored data, 8,060 bytes to a page.
    ''' </summary>
    Private Function IndexStats(ByVal tbl As Table, ByVal blnDetailed As Boolean) As SqlResult
        Dim res As New SqlResult
        If blnDetailed Then
            res.Columns = New List(Of ResultColumn) From { _
                New ResultColumn("ObjectName", "nvarchar"), New ResultColumn("IndexName", "nvarchar"), _
                New ResultColumn("IndexId", "int"), New ResultColumn("IndexType", "nvarchar"), _
                New ResultColumn("PartitionNumber", "int"), New ResultColumn("Depth", "int"), _
                New ResultColumn("Level", "nvarchar"), New ResultColumn("AvgFragmentation", "float"), _
                New ResultColumn("FragmentCount", "bigint"), New ResultColumn("AvgFragmentSize", "float"), _
                New ResultColumn("PageCount", "bigint")}
        Else
            res.Columns = New List(Of ResultColumn) From { _
                New ResultColumn("name", "nvarchar"), New ResultColumn("index_type_desc", "nvarchar"), _
                New ResultColumn("page_count", "bigint"), New ResultColumn("avg_fragmentation_in_percent", "float")}
        End If

        Dim lngBytes As Long = 0
        For Each row() As Object In tbl.Rows
            For Each value As Object In row
                lngBytes += If(TypeOf value Is String, 2 * CStr(value).Length, 8)
            Next
        Next
        AddIndexRow(res, blnDetailed, tbl, "PK_" & tbl.Name, 1, "CLUSTERED INDEX", lngBytes)

        Dim intId As Integer = 256000
        For Each idx As XmlIndex In alIndexes
            intId += 1
            Dim intCol As Integer = tbl.ColumnIndex(idx.Column)
            If intCol < 0 Then Continue For
            Dim lngNodes As Long = 0
            For Each row() As Object In tbl.Rows
                If TypeOf row(intCol) Is String AndAlso CStr(row(intCol)).Length > 0 Then
                    lngNodes += XElement.Parse("<x>" & CStr(row(intCol)) & "</x>").DescendantNodes().Count()
                End If
            Next
            If lngNodes = 0 Then Continue For
            AddIndexRow(res, blnDetailed, tbl, idx.Name, intId, _
                If(idx.Kind = "PRIMARY", "PRIMARY XML INDEX", "XML INDEX"), lngNodes * If(idx.Kind = "PRIMARY", 60, 30))
        Next
        Return res
    End Function

    Private Shared Sub AddIndexRow(ByVal res As SqlResult, ByVal blnDetailed As Boolean, ByVal tbl As Table, _
        ByVal strName As String, ByVal intId As Integer, ByVal strType As String, ByVal lngBytes As Long)
        Dim lngPages As Long = Math.Max(1L, (lngBytes + 8059) \ 8060)
        ' Fragmentation is always 0 here, with a depth of 1 and a single LEAF level, whereas SQL
        ' Server measures these from the index's actual pages.
        If blnDetailed Then
            res.Rows.Add(New Object() {tbl.Name, strName, intId, strType, 1, 1, "LEAF", 0.0, 1L, CDbl(lngPages), lngPages})
        Else
            res.Rows.Add(New Object() {strName, strType, lngPages, 0.0})
        End If
    End Sub

#End Region

#Region " SELECT and UPDATE "

    ''' <summary>
    ''' A row of the FROM clause: each table alias with its table and current row.
    ''' </summary>
    Private Class RowContext
        Public Aliases As New List(Of String)
        Public Tables As New List(Of Table)
        Public Rows As New List(Of Object())
    End Class

    Private Function Update(ByVal tbl As Table, ByVal strCol As String, ByVal strValue As String, _
        ByVal strWhere As String, ByVal vars As Dictionary(Of String, TypedValue)) As SqlResult
        Dim intCol As Integer = tbl.ColumnIndex(strCol)
        If intCol < 0 Then Throw New SqlError("Invalid column name '" & strCol & "'.")
        Dim res As New SqlResult With {.Count = 0}
        Dim ctx As New RowContext
        ctx.Aliases.Add(tbl.Name)
        ctx.Tables.Add(tbl)
        ctx.Rows.Add(Nothing)
        For Each row() As Object In tbl.Rows
            ctx.Rows(0) = row
            If Not Matches(strWhere, ctx, vars) Then Continue For
            Dim value As TypedValue = Evaluate(strValue, ctx, vars)
            row(intCol) = If(tbl.Columns(intCol).SqlType = "xml", ToXmlValue(tbl.Columns(intCol), value), value.Value)
            res.Count += 1
        Next
        Return res
    End Function

    ''' <summary>
    ''' SELECT list FROM tables [WHERE conditions joined by AND] [ORDER BY column]
    ''' [FOR XML AUTO, ELEMENTS, TYPE]: every combination of the tables' rows that meets the
    ''' conditions.
    ''' </summary>
    Private Function ExecuteSelect(ByVal s As String, ByVal vars As Dictionary(Of String, TypedValue)) As SqlResult
        Dim blnForXml As Boolean = False
        Dim mFor As Match = Regex.Match(s, "\s+FOR\s+XML\s+AUTO\s*,\s*ELEMENTS\s*,\s*TYPE\s*$", RX)
        If mFor.Success Then
            blnForXml = True
            s = s.Substring(0, mFor.Index)
        End If
        Dim intFrom As Integer = SqlText.FindKeyword(s, "FROM", 0)
        If intFrom < 0 Then Throw New SqlError("The SQL Server stand-in doesn't know this statement: " & s)
        Dim intWhere As Integer = SqlText.FindKeyword(s, "WHERE", intFrom)
        Dim intOrder As Integer = SqlText.FindKeyword(s, "ORDER BY", intFrom)
        Dim intEnd As Integer = If(intOrder < 0, s.Length, intOrder)
        Dim strList As String = s.Substring(6, intFrom - 6)
        Dim strFrom As String = s.Substring(intFrom + 4, If(intWhere < 0, intEnd, intWhere) - intFrom - 4)
        Dim strWhere As String = If(intWhere < 0, Nothing, s.Substring(intWhere + 5, intEnd - intWhere - 5))
        Dim strOrder As String = If(intOrder < 0, Nothing, s.Substring(intOrder + 8).Trim())

        Dim ctx As New RowContext
        For Each strTable As String In SqlText.SplitTopLevel(strFrom, ","c)
            ' The FROM clause here is only a comma list of tables with optional aliases, combined
            ' as a cross product and filtered by WHERE; JOIN ... ON, which SQL Server accepts,
            ' fails with the FROM-clause error.
            Dim m As Match = Regex.Match(strTable.Trim(), "^(\[[^\]]+\]|\w+)(\s+(AS\s+)?(\[[^\]]+\]|\w+))?$", RX)
            If Not m.Success Then Throw New SqlError("The SQL Server stand-in doesn't know this FROM clause: " & strFrom)
            Dim tbl As Table = GetTable(m.Groups(1).Value)
            ctx.Tables.Add(tbl)
            ctx.Aliases.Add(If(m.Groups(2).Success, m.Groups(4).Value.Trim("["c, "]"c), tbl.Name))
            ctx.Rows.Add(Nothing)
        Next

        Dim alItems As New List(Of String)
        Dim alNames As New List(Of String)
        For Each strItem As String In SqlText.SplitTopLevel(strList, ","c)
            Dim intAs As Integer = SqlText.FindKeyword(strItem, "AS", 0)
            If intAs >= 0 Then
                alItems.Add(strItem.Substring(0, intAs).Trim())
                alNames.Add(strItem.Substring(intAs + 2).Trim().Trim("["c, "]"c))
            Else
                alItems.Add(strItem.Trim())
                Dim mCol As Match = Regex.Match(strItem.Trim(), "^(\w+\.)?(\w+)$")
                alNames.Add(If(mCol.Success, mCol.Groups(2).Value, ""))
            End If
        Next

        ' Every combination of rows that meets the WHERE conditions
        Dim alMatches As New List(Of Object()())
        Dim combine As Action(Of Integer) = Nothing
        combine = _
            Sub(intTable As Integer)
                If intTable = ctx.Tables.Count Then
                    If strWhere Is Nothing OrElse Matches(strWhere, ctx, vars) Then alMatches.Add(ctx.Rows.ToArray())
                    Return
                End If
                For Each row() As Object In ctx.Tables(intTable).Rows
                    ctx.Rows(intTable) = row
                    combine(intTable + 1)
                Next
            End Sub
        combine(0)

        If strOrder IsNot Nothing Then
            Dim keys As New List(Of Object)
            For Each rows()() As Object In alMatches
                ctx.Rows = New List(Of Object())(rows)
                keys.Add(Evaluate(strOrder, ctx, vars).Value)
            Next
            Dim alRows As List(Of Object()()) = alMatches
            ' ORDER BY here takes one expression and sorts ascending only; a DESC or a second key,
            ' both valid in SQL Server, make the expression's evaluation fail.
            alMatches = Enumerable.Range(0, alRows.Count).OrderBy(Function(i) keys(i), Comparer(Of Object).Default) _
                .Select(Function(i) alRows(i)).ToList()
        End If

        Dim res As New SqlResult
        Dim mCount As Match = Regex.Match(alItems(0), "^COUNT\s*\((.+)\)$", RX)
        ' COUNT is recognised only as the sole select item, with no GROUP BY and no other
        ' aggregates, all of which SQL Server accepts.
        If alItems.Count = 1 AndAlso mCount.Success Then
            Dim intCount As Integer = 0
            For Each rows()() As Object In alMatches
                ctx.Rows = New List(Of Object())(rows)
                If mCount.Groups(1).Value.Trim() = "*" OrElse Not Evaluate(mCount.Groups(1).Value, ctx, vars).IsNull Then intCount += 1
            Next
            res.Columns = New List(Of ResultColumn) From {New ResultColumn("", "int")}
            res.Rows.Add(New Object() {intCount})
            Return res
        End If

        ' The columns' types, from the items evaluated on a row of NULLs
        ctx.Rows = ctx.Tables.ConvertAll(Function(t) Enumerable.Repeat(Of Object)(DBNull.Value, t.Columns.Count).ToArray())
        res.Columns = New List(Of ResultColumn)
        For i As Integer = 0 To alItems.Count - 1
            res.Columns.Add(New ResultColumn(alNames(i), Evaluate(alItems(i), ctx, vars).SqlType))
        Next
        For Each rows()() As Object In alMatches
            ctx.Rows = New List(Of Object())(rows)
            Dim values(alItems.Count - 1) As Object
            For i As Integer = 0 To alItems.Count - 1
                Dim tv As TypedValue = Evaluate(alItems(i), ctx, vars)
                values(i) = If(tv.IsNull, DBNull.Value, tv.Value)
            Next
            res.Rows.Add(values)
        Next
        ' Each row becomes one flat element named after the first table's alias; SQL Server's AUTO
        ' mode instead nests elements for the columns of further tables inside the first table's
        ' element.
        If blnForXml Then Return ForXmlAutoElements(res, ctx.Aliases(0))
        Return res
    End Function

    ''' <summary>
    ''' FOR XML AUTO, ELEMENTS, TYPE: one element named after the table alias per row, holding one
    ''' child element per non-NULL value, as a single xml value (NULL when there is no row).
    ''' </summary>
    Private Shared Function ForXmlAutoElements(ByVal res As SqlResult, ByVal strElement As String) As SqlResult
        Dim xml As New SqlResult With {.Columns = New List(Of ResultColumn) From {New ResultColumn("", "xml")}}
        If res.Rows.Count = 0 Then
            xml.Rows.Add(New Object() {DBNull.Value})
            Return xml
        End If
        Dim sb As New StringBuilder
        For Each row() As Object In res.Rows
            Dim xe As New XElement(XmlConvert.EncodeLocalName(strElement))
            For i As Integer = 0 To row.Length - 1
                If row(i) Is DBNull.Value Then Continue For
                xe.Add(New XElement(XmlConvert.EncodeLocalName(res.Columns(i).Name), ToXmlText(row(i), res.Columns(i).SqlType)))
            Next
            sb.Append(xe.ToString(SaveOptions.DisableFormatting))
        Next
        xml.Rows.Add(New Object() {sb.ToString()})
        Return xml
    End Function

    ''' <summary>
    ''' A value as FOR XML writes it: datetime as 1996-07-04T00:00:00, money with four decimals.
    ''' </summary>
    Private Shared Function ToXmlText(ByVal value As Object, ByVal strType As String) As String
        Select Case strType
            Case "datetime" : Return CDate(value).ToString("yyyy-MM-ddTHH:mm:ss" & If(CDate(value).Millisecond = 0, "", ".fff"), CultureInfo.InvariantCulture)
            Case "money" : Return CDec(value).ToString("0.0000", CultureInfo.InvariantCulture)
            Case Else : Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Select
    End Function

    Private Shared Function IsTableName(ByVal strName As String, ByVal ctx As RowContext, ByVal i As Integer) As Boolean
        Return String.Equals(strName, ctx.Aliases(i), StringComparison.OrdinalIgnoreCase) OrElse _
            String.Equals(strName, ctx.Tables(i).Name, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' WHERE: conditions joined by AND, each a comparison or IS [NOT] NULL.
    ''' </summary>
    Private Function Matches(ByVal strWhere As String, ByVal ctx As RowContext, ByVal vars As Dictionary(Of String, TypedValue)) As Boolean
        ' Conditions can only be joined by AND here; OR, NOT and parentheses, which SQL Server
        ' allows, are not handled.
        For Each strCond As String In SqlText.SplitOnKeyword(strWhere, "AND")
            strCond = strCond.Trim()
            Dim mNull As Match = Regex.Match(strCond, "^(.+?)\s+IS\s+(NOT\s+)?NULL$", RX)
            If mNull.Success Then
                If Evaluate(mNull.Groups(1).Value, ctx, vars).IsNull = mNull.Groups(2).Success Then Return False
                Continue For
            End If
            Dim intOp As Integer = -1
            Dim strOp As String = Nothing
            For Each strCandidate As String In New String() {"<>", ">=", "<=", "=", "<", ">"}
                intOp = SqlText.FindOperator(strCond, strCandidate)
                If intOp >= 0 Then
                    strOp = strCandidate
                    Exit For
                End If
            Next
            If strOp Is Nothing Then Throw New SqlError("The SQL Server stand-in doesn't know this condition: " & strCond)
            Dim left As TypedValue = Evaluate(strCond.Substring(0, intOp), ctx, vars)
            Dim right As TypedValue = Evaluate(strCond.Substring(intOp + strOp.Length), ctx, vars)
            If left.IsNull OrElse right.IsNull Then Return False
            Dim intCompare As Integer = CompareValues(left.Value, right.Value)
            Dim blnOk As Boolean
            Select Case strOp
                Case "=" : blnOk = intCompare = 0
                Case "<>" : blnOk = intCompare <> 0
                Case ">=" : blnOk = intCompare >= 0
                Case "<=" : blnOk = intCompare <= 0
                Case "<" : blnOk = intCompare < 0
                Case Else : blnOk = intCompare > 0
            End Select
            If Not blnOk Then Return False
        Next
        Return True
    End Function

    Private Shared Function CompareValues(ByVal a As Object, ByVal b As Object) As Integer
        If TypeOf a Is String OrElse TypeOf b Is String Then
            ' When either side is a string, both are compared here as text by ordinal code with
            ' case ignored. SQL Server converts the string to the other type and uses the
            ' collation. For example, '10' against 9 compares "10" with "9" here and comes out
            ' smaller, but SQL Server converts '10' to int and finds it larger.
            Return String.Compare(Convert.ToString(a, CultureInfo.InvariantCulture), _
                Convert.ToString(b, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)
        End If
        If TypeOf a Is DateTime Then Return CDate(a).CompareTo(CDate(b))
        If TypeOf a Is Boolean OrElse TypeOf b Is Boolean Then Return Convert.ToInt32(a).CompareTo(Convert.ToInt32(b))
        Return Convert.ToDecimal(a).CompareTo(Convert.ToDecimal(b))
    End Function

    ''' <summary>
    ''' An expression: a column, @variable, number, string, CONVERT(nvarchar(n), expression, 126),
    ''' or strings joined by +.
    ''' </summary>
    Private Function Evaluate(ByVal strExpr As String, ByVal rc As RowContext, _
        ByVal vars As Dictionary(Of String, TypedValue)) As TypedValue
        Dim s As String = strExpr.Trim()
        Dim alParts As List(Of String) = SqlText.SplitTopLevel(s, "+"c)
        ' + always concatenates here, so 1 + 2 gives '12' where SQL Server adds the numbers to 3;
        ' a NULL part gives NULL in both.
        If alParts.Count > 1 Then
            Dim sb As New StringBuilder
            For Each strPart As String In alParts
                Dim tv As TypedValue = Evaluate(strPart, rc, vars)
                If tv.IsNull Then Return New TypedValue(DBNull.Value, "nvarchar")
                sb.Append(Convert.ToString(tv.Value, CultureInfo.InvariantCulture))
            Next
            Return New TypedValue(sb.ToString(), "nvarchar")
        End If

        Dim m As Match = Regex.Match(s, "^N?'(.*)'$", RX)
        If m.Success Then Return New TypedValue(m.Groups(1).Value.Replace("''", "'"), "nvarchar")
        ' Only whole-number literals are read here. A decimal literal such as 1.5, which is valid
        ' in SQL Server, matches the column pattern below as column 5 of a table named 1, so it
        ' fails as an invalid column.
        If Regex.IsMatch(s, "^-?\d+$") Then Return New TypedValue(Integer.Parse(s, CultureInfo.InvariantCulture), "int")
        If s.StartsWith("@") Then
            If Not vars.ContainsKey(s) Then Throw New SqlError("Must declare the scalar variable """ & s & """.")
            Return vars(s)
        End If

        m = Regex.Match(s, "^CONVERT\s*\(\s*nvarchar\s*\(\s*\d+\s*\)\s*,(.+),\s*126\s*\)$", RX)
        If m.Success Then
            Dim tv As TypedValue = Evaluate(m.Groups(1).Value, rc, vars)
            If tv.IsNull Then Return New TypedValue(DBNull.Value, "nvarchar")
            ' Style 126 (ISO 8601) leaves out zero milliseconds.
            Return New TypedValue(ToXmlText(tv.Value, tv.SqlType), "nvarchar")
        End If

        m = Regex.Match(s, "^((\w+\.)?\w+)\.(query|exist|value)\s*\((.*)\)$", RX)
        If m.Success Then Return XmlMethod(m.Groups(1).Value, m.Groups(3).Value.ToLowerInvariant(), m.Groups(4).Value, rc, vars)

        m = Regex.Match(s, "^((\[[^\]]+\]|\w+)\.)?(\[[^\]]+\]|\w+)$")
        If m.Success Then
            Dim strCol As String = m.Groups(3).Value.Trim("["c, "]"c)
            For i As Integer = 0 To rc.Tables.Count - 1
                If m.Groups(1).Success AndAlso Not IsTableName(m.Groups(2).Value.Trim("["c, "]"c), rc, i) Then Continue For
                Dim intCol As Integer = rc.Tables(i).ColumnIndex(strCol)
                If intCol >= 0 Then Return New TypedValue(rc.Rows(i)(intCol), rc.Tables(i).Columns(intCol).SqlType)
            Next
            Throw New SqlError("Invalid column name '" & strCol & "'.")
        End If

        Throw New SqlError("The SQL Server stand-in doesn't know this expression: " & s)
    End Function

    ''' <summary>
    ''' column.query('xquery') gives xml, column.exist('xquery') a bit, column.value('xquery',
    ''' 'sql type') the singleton's value in that type; each is NULL where the column is.
    ''' </summary>
    Private Function XmlMethod(ByVal strColumn As String, ByVal strMethod As String, ByVal strArgs As String, _
        ByVal rc As RowContext, ByVal vars As Dictionary(Of String, TypedValue)) As TypedValue
        Dim alArgs As List(Of String) = SqlText.SplitTopLevel(strArgs, ","c)
        Dim strType As String = If(strMethod = "query", "xml", If(strMethod = "exist", "bit", "nvarchar"))
        Dim mQuery As Match = Regex.Match(alArgs(0).Trim(), "^N?'(.*)'$", RX)
        If Not mQuery.Success OrElse alArgs.Count <> If(strMethod = "value", 2, 1) Then
            Throw New SqlError("Incorrect arguments for the xml data type method """ & strMethod & """.")
        End If
        If strMethod = "value" Then
            Dim strSqlType As String = Regex.Match(alArgs(1).Trim(), "^N?'\s*(\w+)", RX).Groups(1).Value.ToLowerInvariant()
            ' value() converts only to these types here; any other type named, such as
            ' decimal(10,2), comes back as nvarchar text, where SQL Server converts to the named
            ' type.
            strType = If(New String() {"int", "bigint", "float", "datetime", "bit", "money"}.Contains(strSqlType), strSqlType, "nvarchar")
        End If
        Dim column As TypedValue = Evaluate(strColumn, rc, vars)
        If column.SqlType <> "xml" Then Throw New SqlError("Cannot call methods on " & column.SqlType & ".")
        If column.IsNull Then Return New TypedValue(DBNull.Value, strType)

        Dim items As List(Of Object)
        Try
            items = XQueryEvaluator.Evaluate(mQuery.Groups(1).Value.Replace("''", "'"), CStr(column.Value), _
                Function(strName As String)
                    Dim tv As TypedValue = Evaluate(strName, rc, vars)
                    Return If(tv.IsNull, Nothing, tv.Value)
                End Function)
        Catch ex As Exception When TypeOf ex Is XQueryError OrElse TypeOf ex Is XmlException
            Throw New SqlError("XQuery [" & strColumn & "." & strMethod & "()]: " & ex.Message)
        End Try

        Select Case strMethod
            Case "query" : Return New TypedValue(XQueryEvaluator.Serialize(items), "xml")
            Case "exist" : Return New TypedValue(items.Count > 0, "bit")
        End Select
        If items.Count > 1 Then
            Throw New SqlError("XQuery [" & strColumn & ".value()]: 'value()' requires a singleton (or empty sequence), found a sequence of " & _
                items.Count & " items")
        End If
        If items.Count = 0 Then Return New TypedValue(DBNull.Value, strType)
        Dim strText As String = XQueryEvaluator.AtomicText(items(0))
        Try
            ' bigint is read with the int parser here, so only values in the Integer range come
            ' through, while SQL Server's bigint holds 64-bit values.
            Return New TypedValue(If(strType = "nvarchar", strText, ParseValue(strText, If(strType = "bigint", "int", strType))), strType)
        Catch ex As FormatException
            Throw New SqlError("Conversion failed when converting the value '" & strText & "' to data type " & strType & ".")
        End Try
    End Function

#End Region

End Class
