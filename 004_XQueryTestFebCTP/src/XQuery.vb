' Runs a Windows Forms demo of SQL Server xml columns on the Orders table. It adds the OrderXML1
' and OrderXML2 columns, fills them row by row with one document per order, and can bind them to
' XML schema collections and XML indexes. It then runs XQuery expressions against them and shows
' timing figures. Load reads the order IDs that every fill loop walks and sets the schema and
' index check boxes from the database. All database work shares one SqlConnection and one
' SqlCommand, and blnBypassHandler lets code set check boxes without their handlers running DDL.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Configuration
Imports System.Text
Imports System.Xml
Imports System.Security

Public Class XQuery
    Inherits System.Windows.Forms.Form

#Region "Requirements Declarations and Validation"
    ''' <summary>
    ''' Opened and closed around each unit of work, and most methods close it again in Finally. A
    ''' caller cannot count on it staying open after calling another method here, and methods that
    ''' call Open without checking State need it closed on entry.
    ''' </summary>
    Private cnNwind As SqlConnection
    Private cmNwind As New SqlCommand
    ''' <summary>
    ''' Checked in Load, and blnEnableIE records whether a file exists at this path. A path starting
    ''' with a backslash is resolved against the root of the current drive.
    ''' </summary>
    Private strIEFile As String = "\Program Files\Internet Explorer\Iexplore.exe"
    Private blnEnableIE As Boolean
    Private strNS As String
    Private blnTyped As Boolean
    Private strXmlColName As String
    Private intXmlCol As Integer
    Private alCustomerIDs As New ArrayList
    ''' <summary>
    ''' Holds every OrderID in ascending order, loaded once in Load. Its count sets the progress bar
    ''' maximum and the loop range of each fill, and its last item picks the row whose stored
    ''' document is displayed.
    ''' </summary>
    Private alOrderIDs As New ArrayList
    Private blnXML1Exists As Boolean
    Private blnXML2Exists As Boolean
    ''' <summary>
    ''' Counts characters of generated XML. The document builders add each document's length,
    ''' GetXQueryResult sets it to the result length, and chkBytes switches the figures to thousands
    ''' of these.
    ''' </summary>
    Private lngBytes As Long
    ''' <summary>
    ''' Holds the rows updated by the latest fill or the rows read by the latest XQuery. Divided by
    ''' dblTime it gives the rate shown in txtRowsPerSec.
    ''' </summary>
    Private intRows As Integer
    Private dblTime As Double
    ''' <summary>
    ''' Set just before code changes a check box, so that box's CheckedChanged handler returns
    ''' without running DDL. The schema handlers clear the flag on the first event they see. The
    ''' index handlers leave it set, so the code that set it must clear it.
    ''' </summary>
    Private blnBypassHandler As Boolean
    Private blnHasLoaded As Boolean
    ''' <summary>
    ''' A new instance is made before each timed operation, and Start, ElapsedTime and Done bracket
    ''' the part being measured.
    ''' </summary>
    Private objTimer As Stopwatch
    Private sbXML As StringBuilder
    Private blnIsOrderXML1 As Boolean
    Private blnIsOrderXML2 As Boolean
    Private intXML1Start As Integer
    Private intXML2Start As Integer
    ''' <summary>
    ''' Counts fill failures whose message contains 'Cannot create'. It is reset at the start of
    ''' each fill and reported afterward together with strSizeError.
    ''' </summary>
    Private intSizeErrors As Integer
    Private blnGetIndexStats As Boolean
    ''' <summary>
    ''' Appended to every sample query so the editable box ends with instructions. These lines are
    ''' SQL comments, so the batch still runs when it is executed with them in place.
    ''' </summary>
    Private strClick As String = _
        ControlChars.NewLine _
        & ControlChars.NewLine _
        & "-- Edit the XQuery expression to return the specified data or documents" _
        & ControlChars.NewLine _
        & "-- Click Execute XQuery Expression to display the result"
    ''' <summary>
    ''' Shown after a fill, prefixed by the error count. DBCC CLEANTABLE, which Load runs when
    ''' CleanTablesOnStart is set, reclaims space left by dropped variable-length columns, such as
    ''' the xml columns this form drops and re-adds.
    ''' </summary>
    Private strSizeError As String = "error(s) have occurred during " _
        & "modifications of the table's xml column's content. These errors result " _
        & "in NULL xml column values. " _
        & ControlChars.NewLine _
        & " To correct this problem you must restart the program, which (by default) " _
        & "runs 'DBCC CLEANTABLE' on tables with xml columns. If you've set the " _
        & "CleanTablesOnStart user setting to False, change the setting to True before " _
        & "restarting the project."

    ' Get connection state, databases, XML columns, and check DB objects
    Private Sub XQuery_Load(ByVal sender As Object, _
    ByVal e As System.EventArgs) _
    Handles MyBase.Load
        Dim strCon As String = Nothing
        Try
            ' Only sets the flag when the file exists; a missing file leaves blnEnableIE False
            ' without raising an error.
            If File.Exists(strIEFile) Then blnEnableIE = True
            strCon = My.Settings.NorthwindConnection
            cnNwind = New SqlConnection(strCon)
            cmNwind.Connection = cnNwind
            cmNwind.CommandType = CommandType.Text
            ' The connection stays open through the cleanup, the drop or sync steps and the
            ' OrderID read. It is closed before AddOrderXmlColumns, which calls Open
            ' unconditionally and would fail on a connection that is already open.
            cnNwind.Open()

            ' Determine if user wants to drop the existing xml columns
            Dim blnDropXmlCols As Boolean = My.Settings.DropOrdersXMLOnStart
            ' Runs before anything is dropped, so space from columns dropped in earlier sessions
            ' is reclaimed at every start while the setting is on. The first argument names the
            ' database and the second names the table.
            If My.Settings.CleanTablesOnStart Then
                Dim strClean As String = _
                    "DBCC CLEANTABLE ('Northwind', 'Orders'); "
                cmNwind.CommandText = strClean
                cmNwind.ExecuteNonQuery()
            End If
            ' Drop path, done for each column in turn. Indexes go first because a column with
            ' indexes on it cannot be dropped. The column goes next, because a schema collection
            ' cannot be dropped while a column is typed by it. Each statement has its own Try, so
            ' a missing column or collection on a fresh database does not stop the remaining
            ' steps.
            If blnDropXmlCols = True Then
                Dim strSQL As String = Nothing
                Dim strResult As String = Nothing
                Dim strColName As String = Nothing
                Dim strTableName As String = Nothing
                cmNwind.CommandTimeout = 30
                ' The two passes differ only in the column name; both act on Orders.
                For intCounter As Integer = 0 To 1
                    Select Case intCounter
                        Case 0
                            strTableName = "Orders"
                            strColName = "OrderXML1"
                        Case 1
                            strTableName = "Orders"
                            strColName = "OrderXML2"
                    End Select
                    ' True keeps the connection open for the ALTER TABLE statements that follow in
                    ' this pass.
                    DropXMLIndexes(strTableName, strColName, True)
                    strSQL = _
                        "ALTER TABLE " & strTableName _
                        & " DROP COLUMN " & strColName & "; "
                    cmNwind.CommandText = strSQL
                    strResult = _
                    strResult & strSQL & ControlChars.NewLine
                    Try
                        cmNwind.ExecuteNonQuery()
                    Catch xe As Exception
                        ' The failure is recorded in strResult and the loop moves on to the schema
                        ' collection drop.
                        strResult = strResult & xe.Message & ControlChars.NewLine
                    End Try
                    strSQL = "DROP XML SCHEMA COLLECTION " & strColName & "SchemaColl; "
                    cmNwind.CommandText = strSQL
                    strResult = strResult & strSQL & ControlChars.NewLine
                    Try
                        cmNwind.ExecuteNonQuery()
                    Catch ex As Exception
                        strResult = strResult & ex.Message & ControlChars.NewLine
                    End Try
                Next intCounter
            Else
                ' Sync path: the columns are kept, so the Schema and Index boxes are set from what
                ' exists in the database. TestSchemaCollections is given the stem 'Order', from
                ' which it builds OrderXML1SchemaColl and OrderXML2SchemaColl.
                If cnNwind.State <> ConnectionState.Open Then cnNwind.Open()
                TestSchemaCollections("Order")
                chkOrderXML1Index.Enabled = True
                chkOrderXML2Index.Enabled = True
                GetTableXmlIndexes("Orders")
            End If

            ' Loads the ID list that all fills iterate over. ORDER BY makes the last item the
            ' highest OrderID, which SaveAndDisplayData and the intXML1Start and intXML2Start
            ' values depend on.
            Dim strSQL1 As String = "SELECT OrderID " _
                & "FROM Orders " _
                & "ORDER BY OrderID"
            cmNwind.CommandText = strSQL1
            Dim rdr As SqlDataReader = cmNwind.ExecuteReader()
            With rdr
                If .HasRows = True Then
                    Do While .Read()
                        ' GetValue keeps the boxed integer. Readers convert it back with CInt, and
                        ' the AddWithValue call in UpdateOrdersXML1 infers the parameter type from
                        ' it.
                        alOrderIDs.Add(.GetValue(0))
                    Loop
                End If
                .Close()
            End With
            cnNwind.Close()
            ' In drop mode both columns were removed above, so they are added back as empty,
            ' untyped, nullable xml columns until a Fill button is used.
            If My.Settings.DropOrdersXMLOnStart Then AddOrderXmlColumns()
            ' Show the instructions
            txtOrderSQL.Text = _
                "-- Click Fill OrderXML1 and Fill OrderXML2 to populate the Orders table's xml columns." & _
                ControlChars.NewLine & _
                ControlChars.NewLine & _
                "-- Mark a Schema check box to add an XmlSchemaCollection for XML document validation." & _
                ControlChars.NewLine & _
                ControlChars.NewLine & _
                "-- Mark an Index check box to add a primary XML index and, optionally, one or " & _
                "more secondary XML indexes to the xml column." & _
                ControlChars.NewLine & _
                ControlChars.NewLine & _
                "-- Select a sample query or Clear to enable the Execute XQuery Expression button."
        Catch xe As SqlException
            Application.UseWaitCursor = False
            ' Matches the server's message for a database that cannot be opened and replaces it
            ' with directions for editing the connection string. Other SqlExceptions are shown
            ' with their own message.
            If xe.Message.Contains("Cannot open database") Then
                Dim strError As String = "The '" & strCon & "' connection string can't open the 'Northwind' database." _
                    & " Open app.config and change the 'connectionString' attribute value to point to your SQL Server 2005" _
                    & " or SQL Express instance with the required database."
                MsgBox(strError, MsgBoxStyle.Exclamation, "Failed to Open the Northwind Database")
            Else
                MsgBox(xe.Message, MsgBoxStyle.Exclamation, "Exception During Load Event")
            End If
        Catch ex As Exception
            Application.UseWaitCursor = False
            MsgBox(ex.Message)
        Finally
            cnNwind.Close()
            ' Set on every path, including failures, and the wait cursor is cleared in all cases.
            blnHasLoaded = True
            Application.UseWaitCursor = False
        End Try
    End Sub

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Drops the three secondary XML indexes and then the primary index of one column, using the
    ''' pidx_ and sidx_path_, sidx_value_, sidx_prop_ names that CreateOrderXMLIndexes creates. Each
    ''' DROP runs in its own Try and is logged as (Dropped) or (Missing), so a column with only some
    ''' of these indexes, or none, still goes through every step. Returns a repopulate hint followed
    ''' by the log. blnIsOpen False closes the connection at the end; True leaves it open for a
    ''' caller that runs more statements.
    ''' </summary>
    Private Function DropXMLIndexes(ByVal strTableName As String, _
        ByVal strColName As String, ByVal blnIsOpen As Boolean) As String
        Dim strResult As String = Nothing
        Dim strSQL As String = Nothing
        If cnNwind.State <> ConnectionState.Open Then cnNwind.Open()

        ' For a SalesOrders table the stem changes, so OrderXML1 becomes SalesOrderXML1 and the
        ' index names follow it.
        If strTableName = "SalesOrders" Then
            strColName = Replace(strColName, "Order", "SalesOrder")
        End If

        ' Counter values 0 to 3 pick the statement, with the three secondary indexes first and the
        ' primary index last.
        For intCounter As Integer = 0 To 3
            ' Drop all secondary and primary indexes
            Select Case intCounter
                Case 0
                    strSQL = "DROP INDEX sidx_prop_" & strColName & " ON " _
                        & strTableName & "; "
                Case 1
                    strSQL = "DROP INDEX sidx_value_" & strColName & " ON " _
                        & strTableName & "; "
                Case 2
                    strSQL = "DROP INDEX sidx_path_" & strColName & " ON " _
                        & strTableName & "; "
                Case 3
                    strSQL = "DROP INDEX pidx_" & strColName & " ON " _
                        & strTableName & "; "
                Case 4
                    strColName = Replace(strColName, "Order", "SalesOrder")
                    strSQL = "DROP INDEX pidx_" & strColName & " ON " _
                        & strTableName & "; "
            End Select
            cmNwind.CommandText = strSQL
            Try
                cmNwind.ExecuteNonQuery()
                strSQL = strSQL & " (Dropped)"
            Catch xe As Exception
                strSQL = strSQL & " (Missing)"
            End Try
            strResult = strResult & strSQL & ControlChars.NewLine
            ' Clears the secondary boxes of the matching column, unless its Index box is still
            ' checked for a schema change to rebuild them. These boxes have no CheckedChanged
            ' handler in this class, so no bypass is needed.
            If strTableName.Contains("Orders") Then
                If strColName.Contains("XML1") And Not chkOrderXML1Index.Checked Then
                    chkOrderXML1IndexPath.Checked = False
                    chkOrderXML1IndexValue.Checked = False
                    chkOrderXML1IndexProp.Checked = False
                ElseIf strColName.Contains("XML2") And Not chkOrderXML2Index.Checked Then
                    chkOrderXML2IndexPath.Checked = False
                    chkOrderXML2IndexValue.Checked = False
                    chkOrderXML2IndexProp.Checked = False
                End If
            End If
        Next intCounter
        If blnIsOpen = False Then cnNwind.Close()
        Dim strRepop As String = _
            "-- Click Fill " & strColName & " to repopulate the column" _
            & ControlChars.NewLine
        ' The hint comes first so the result box shows that the column needs refilling.
        Return strRepop & strResult
    End Function

    ' Checks which xml columns have schema collections
    Private Sub TestSchemaCollections(ByVal strColName As String)
        Dim strSQL As String = Nothing
        Try
            ' Pass 1 checks OrderXML1's collection, and pass 2 reuses the same text with XML1
            ' replaced by XML2. The .query filter returns only a schema whose targetNamespace ends
            ' with the stem, which keeps the result small.
            For intCount As Integer = 1 To 2
                ' Minimal query needed to test for schema
                strSQL = "SELECT xml_schema_namespace(N'dbo',N'" _
                    & strColName & "XML1SchemaColl')"
                strSQL = strSQL & ".query('/xs:schema[@targetNamespace=""" _
                    & "http://www.northwind.com/schemas/" & strColName & """]')"
                If intCount = 2 Then strSQL = Replace(strSQL, "XML1", "XML2")
                cmNwind.CommandText = strSQL
                ' Set before the Checked assignments so the schema handler returns instead of
                ' creating or dropping a collection. That handler clears the flag when it fires,
                ' and Finally clears it when no event fires because the value was already right.
                blnBypassHandler = True
                Dim rdr As XmlReader = Nothing
                Try
                    ' A returned reader marks the collection as present. Nothing, or any error
                    ' such as a nonexistent collection, leaves the box unchecked.
                    rdr = cmNwind.ExecuteXmlReader()
                    If rdr Is Nothing Then
                        If intCount = 2 Then
                            chkOrderXML2Schema.Checked = False
                        Else
                            chkOrderXML1Schema.Checked = False
                        End If
                    Else
                        If intCount = 2 Then
                            chkOrderXML2Schema.Checked = True
                        Else
                            chkOrderXML1Schema.Checked = True
                        End If
                    End If
                    rdr.Close()
                Catch ex As Exception
                    If intCount = 2 Then chkOrderXML2Schema.Checked = False Else chkOrderXML1Schema.Checked = False
                Finally
                    blnBypassHandler = False
                    If rdr IsNot Nothing Then rdr.Close()
                End Try
            Next intCount
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _
            "TestSchemaCollections Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the names of every XML index in the database, not only those on strTableName, and
    ''' joins them as 'name, name, ' for SetIndexCheckBoxes. It does not open the connection, so the
    ''' caller must, as Load does. When no XML index exists the boxes keep their current state, and
    ''' errors are ignored.
    ''' </summary>
    Private Sub GetTableXmlIndexes(ByVal strTableName As String)
        Dim strSQL As String
        strSQL = "SELECT name FROM sys.indexes " _
            & "WHERE type_desc = 'XML'; "

        Dim rdr As SqlDataReader = Nothing
        Dim strIndexes As String = Nothing
        cmNwind.CommandText = strSQL
        Try
            rdr = cmNwind.ExecuteReader()
            With rdr
                If .HasRows Then
                    Do While .Read
                        strIndexes = strIndexes & .GetString(0) & ", "
                    Loop
                    ' The reader is closed before the check boxes are updated, so the shared
                    ' command and connection are free when this method returns.
                    .Close()
                    SetIndexCheckBoxes(strTableName, strIndexes)
                Else
                    Exit Try
                End If
            End With
        Catch xe As Exception
            ' Do nothing
        Finally
            If rdr IsNot Nothing AndAlso rdr.IsClosed = False Then rdr.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Sets the eight Index boxes by looking for each expected index name as a substring of the
    ''' comma-joined list. The bypass flag is held so the Index handlers create or drop nothing.
    ''' Example: table 'Orders' with the list 'pidx_OrderXML1, sidx_path_OrderXML1, ' leaves only
    ''' the OrderXML1 Index and Path boxes checked. The table name only picks the stem; the boxes
    ''' set are the OrderXML ones whatever table is passed.
    ''' </summary>
    Private Sub SetIndexCheckBoxes(ByVal strTableName As String, _
        ByVal strIndexes As String)
        Dim strColName As String = Nothing
        If strTableName = "SalesOrders" Then
            strColName = "SalesOrder"
        ElseIf strTableName = "Orders" Then
            strColName = "Order"
        ElseIf strTableName = "Customers" Then
            strColName = "Customer"
        End If
        blnBypassHandler = True
        If strIndexes.Contains("pidx_" & strColName & "XML1") Then
            chkOrderXML1Index.Checked = True
        Else
            chkOrderXML1Index.Checked = False
        End If
        If strIndexes.Contains("sidx_path_" & strColName & "XML1") Then
            chkOrderXML1IndexPath.Checked = True
        Else
            chkOrderXML1IndexPath.Checked = False
        End If

        If strIndexes.Contains("sidx_value_" & strColName & "XML1") Then
            chkOrderXML1IndexValue.Checked = True
        Else
            chkOrderXML1IndexValue.Checked = False
        End If
        If strIndexes.Contains("sidx_prop_" & strColName & "XML1") Then
            chkOrderXML1IndexProp.Checked = True
        Else
            chkOrderXML1IndexProp.Checked = False
        End If
        If strIndexes.Contains("pidx_" & strColName & "XML2") Then
            chkOrderXML2Index.Checked = True
        Else
            chkOrderXML2Index.Checked = False
        End If
        If strIndexes.Contains("sidx_path_" & strColName & "XML2") Then
            chkOrderXML2IndexPath.Checked = True
        Else
            chkOrderXML2IndexPath.Checked = False
        End If
        If strIndexes.Contains("sidx_value_" & strColName & "XML2") Then
            chkOrderXML2IndexValue.Checked = True
        Else
            chkOrderXML2IndexValue.Checked = False
        End If
        If strIndexes.Contains("sidx_prop_" & strColName & "XML2") Then
            chkOrderXML2IndexProp.Checked = True
        Else
            chkOrderXML2IndexProp.Checked = False
        End If
        blnBypassHandler = False
    End Sub

    ''' <summary>
    ''' Adds OrderXML1 and OrderXML2 in one ALTER TABLE as nullable, untyped xml, and clears the
    ''' Schema and Index boxes to match the new empty columns. ExecuteNonQuery returns -1 for this
    ''' statement because it changes no rows, and that value is what enables the column controls.
    ''' The connection must be closed on entry because Open is called without checking State.
    ''' </summary>
    Private Sub AddOrderXmlColumns()
        Try
            txtOrderSQL.Text = ""
            blnBypassHandler = True
            chkOrderXML1Schema.Checked = False
            chkOrderXML1Index.Checked = False
            chkOrderXML2Schema.Checked = False
            chkOrderXML2Index.Checked = False
            Dim strSQL As String = _
                "ALTER TABLE Orders " _
                & "ADD OrderXML1 xml NULL, " _
                & "OrderXML2 xml NULL; "
            cmNwind.CommandText = strSQL
            cnNwind.Open()
            Dim intResult As Integer = _
                cmNwind.ExecuteNonQuery()
            If intResult = -1 Then
                txtOrdersXQResult.Text = ""
                OrdersControlState(True)
            End If
            cnNwind.Close()
        Catch ex As Exception
            ' Messages containing 'failed' get a short prompt to add the columns again; any other
            ' message is shown as it is.
            If ex.Message.Contains("failed") Then
                txtOrdersXQResult.Text = "Click Add xml Columns to correct the problem"
            Else
                txtOrdersXQResult.Text = ex.Message
            End If
        Finally
            blnBypassHandler = False
            cnNwind.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Turns a typed column back into an untyped one. It drops the column's XML indexes, drops the
    ''' column and its documents, drops &lt;column&gt;SchemaColl, then adds the column back as
    ''' nullable untyped xml. The collection can only be dropped after the typed column is gone,
    ''' which fixes this order. Each statement runs in its own Try so later steps still run after a
    ''' failure, and the log is returned under a repopulate hint.
    ''' </summary>
    Private Function DropXmlSchemaCollection(ByVal strTableName As String, ByVal strColName As String) As String
        Try
            Dim strResult As String = Nothing
            Dim strDropColSQL As String
            Dim strDropCollSQL As String
            Dim strAlterSQL As String
            txtOrdersXQResult.Text = ""
            ' False makes DropXMLIndexes close the connection, which the unconditional Open below
            ' requires.
            DropXMLIndexes(strTableName, strColName, False)
            strDropColSQL = _
                "ALTER TABLE " & strTableName _
                & " DROP COLUMN " & strColName & "; "
            strDropCollSQL = _
                "DROP XML SCHEMA COLLECTION " & strColName & "SchemaColl; "
            strAlterSQL = _
                "ALTER TABLE " & strTableName _
                & " ADD " & strColName & " xml NULL;"
            cnNwind.Open()
            For intCount As Integer = 1 To 3
                If intCount = 1 Then
                    cmNwind.CommandText = strDropColSQL
                    strResult = strResult & strDropColSQL
                ElseIf intCount = 2 Then
                    cmNwind.CommandText = strDropCollSQL
                    strResult = strResult & strDropCollSQL
                ElseIf intCount = 3 Then
                    cmNwind.CommandText = strAlterSQL
                    strResult = strResult & strAlterSQL
                End If
                strResult = strResult & ControlChars.NewLine
                Try
                    cmNwind.ExecuteNonQuery()
                Catch xe As Exception
                    strResult = strResult & xe.Message & ControlChars.NewLine
                End Try
            Next
            cnNwind.Close()
            Return "-- Click Fill " & strColName & " to repopulate the column" _
                & ControlChars.NewLine & strResult
        Catch ex As Exception
            Return ex.Message
        Finally
            cnNwind.Close()
        End Try
    End Function

    ''' <summary>
    ''' Enables or disables both Fill buttons and all ten schema and index boxes together. Fills and
    ''' index builds call it with False first and True at the end, so no DDL can start from these
    ''' controls while a long operation runs.
    ''' </summary>
    Private Sub OrdersControlState(ByVal blnEnabled As Boolean)
        btnFillOrderXML1.Enabled = blnEnabled
        btnFillOrderXML2.Enabled = blnEnabled
        chkOrderXML1Schema.Enabled = blnEnabled
        chkOrderXML2Schema.Enabled = blnEnabled
        chkOrderXML1Index.Enabled = blnEnabled
        chkOrderXML1IndexPath.Enabled = blnEnabled
        chkOrderXML1IndexValue.Enabled = blnEnabled
        chkOrderXML1IndexProp.Enabled = blnEnabled
        chkOrderXML2Index.Enabled = blnEnabled
        chkOrderXML2IndexPath.Enabled = blnEnabled
        chkOrderXML2IndexValue.Enabled = blnEnabled
        chkOrderXML2IndexProp.Enabled = blnEnabled
    End Sub
#End Region

#Region "Data Population Handlers"

    ''' <summary>
    ''' Relabels the figure boxes and recomputes them from the stored lngBytes, intRows and dblTime
    ''' without rerunning anything, and only when txtTime holds a value. Example: lngBytes 2500 and
    ''' dblTime 0.5 give 2.5 KChars and 5.0 KC/Sec. Values of 1.0 or less get three decimals, so
    ''' lngBytes 800 shows as 0.800.
    ''' </summary>
    Private Sub chkBytes_CheckedChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) _
    Handles chkBytes.CheckedChanged
        If chkBytes.Checked Then
            lblRows.Text = "KChars:"
            lblRowsPerSec.Text = "KC/Sec:"
            If txtTime.Text.Length > 0 Then
                Dim dblKBytes As Double = (lngBytes / 1000.0)
                If dblKBytes > 1.0 Then
                    txtRows.Text = dblKBytes.ToString("#0.0")
                Else
                    txtRows.Text = dblKBytes.ToString("0.000")
                End If
                txtRowsPerSec.Text = (dblKBytes / dblTime).ToString("#0.0")
            End If
        Else
            lblRows.Text = "Rows:"
            lblRowsPerSec.Text = "Rows/Sec:"
            If txtTime.Text.Length > 0 Then
                txtRows.Text = CStr(intRows)
                txtRowsPerSec.Text = (intRows / dblTime).ToString("#0.0")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills OrderXML1 on the server. It builds a batch that turns one Orders row into an Order
    ''' element with FOR XML AUTO, ELEMENTS, TYPE and stores it back in the same row.
    ''' UpdateOrdersXML1 then runs that batch once per OrderID. When the Schema box is checked,
    ''' UpdateOrdersXML1 ignores this batch and stores documents built on the client instead.
    ''' </summary>
    Private Sub btnFillOrderXML1_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) _
    Handles btnFillOrderXML1.Click
        btnExecuteOrders.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        OrdersControlState(False)
        txtOrderSQL.Text = ""
        txtOrdersXQResult.Text = ""
        intRows = 0
        intSizeErrors = 0 ' Clear size errors
        pbFillColumn.Value = 0
        pbFillColumn.Maximum = alOrderIDs.Count
        ' Also unchecks chkBytes, so every fill starts out showing row counts.
        ClearTimingData()
        My.Application.DoEvents()
        lngBytes = 0

        Dim blnIsExplicitBin As Boolean
        Dim blnIsExplicitTxt As Boolean
        Dim strOrderXML1SQL As String = Nothing
        objTimer = New Stopwatch
        blnIsOrderXML1 = False
        strOrderXML1SQL = _
            "DECLARE @OrderXML xml; " _
            & "SET @OrderXML = (SELECT OrderID, CustomerID, EmployeeID, "
        ' Both flags are False here, so only the last branch runs and the dates are selected
        ' unchanged. The other branches would emit style-126 ISO 8601 text with a Z suffix, either
        ' as bare values or wrapped in tags.
        blnIsExplicitBin = False
        blnIsExplicitTxt = False
        If blnIsExplicitBin = True Then
            strOrderXML1SQL = strOrderXML1SQL _
                & "CONVERT(nvarchar(30), OrderDate, 126) + N'Z', " _
                & "CONVERT(nvarchar(30), RequiredDate, 126) + N'Z', " _
                & "CONVERT(nvarchar(30), ShippedDate, 126) + N'Z', "
        ElseIf blnIsExplicitTxt = True Then
            strOrderXML1SQL = strOrderXML1SQL _
                & "'<OrderDate>' + CONVERT(nvarchar(30), OrderDate, 126) + " _
                & "N'Z</OrderDate>', " _
                & "'<RequiredDate>' + CONVERT(nvarchar(30), RequiredDate, 126) + " _
                & "N'Z</RequiredDate>', " _
                & "'<ShippedDate>' + CONVERT(nvarchar(30), ShippedDate, 126) + " _
                & "N'Z</ShippedDate>', "
        Else
            strOrderXML1SQL = strOrderXML1SQL _
                & "OrderDate, RequiredDate, ShippedDate, "
        End If
        ' The alias [Order] names the element, and ELEMENTS makes each column a child element.
        ' Under ELEMENTS a NULL column, such as ShippedDate on an unshipped order, produces no
        ' element. TYPE returns xml so the UPDATE can assign it directly, and @OrderID is bound
        ' per row by UpdateOrdersXML1.
        strOrderXML1SQL = strOrderXML1SQL _
            & "ShipVia, Freight, ShipName, ShipAddress, ShipCity, ShipRegion, " _
            & "ShipPostalCode, ShipCountry " _
            & "FROM Orders AS [Order] " _
            & "WHERE OrderID = @OrderID FOR XML AUTO, ELEMENTS, TYPE); " _
            & ControlChars.NewLine _
            & "UPDATE Orders SET OrderXML1 = @OrderXML " _
            & "WHERE OrderID = @OrderID; "
        txtOrderSQL.Text = strOrderXML1SQL
        My.Application.DoEvents()
        intRows = UpdateOrdersXML1(strOrderXML1SQL, "OrderXML1")
        Me.Cursor = Cursors.Default
        OrdersControlState(True)
        chkOrderXML1Index.Enabled = True
        btnFillOrderXML1.Focus()
    End Sub

    ''' <summary>
    ''' Runs the OrderXML1 fill and returns the number of rows updated. With the Schema box checked,
    ''' each row gets a document from CreateOrderXML1Doc embedded as an N'...' literal, so the
    ''' statement text changes per row. Otherwise the caller's batch runs once per OrderID and only
    ''' the parameter value changes. Both paths time the loop, show the last order's stored document
    ''' via SaveAndDisplayData and fill the rate boxes. strColName is used only on the second path.
    ''' </summary>
    Public Function UpdateOrdersXML1(ByVal strSQL As String, _
    ByVal strColName As String) As Integer

        btnExecuteOrders.Enabled = False
        Dim intOrderID As Integer
        intRows = 0
        blnIsOrderXML1 = True
        blnIsOrderXML2 = False
        objTimer = New Stopwatch
        If chkOrderXML1Schema.Checked = True Then

            ' Fill doc with parameterized query and XmlSchemaCollection
            blnIsOrderXML1 = True
            ' Index 0 is where CreateOrderXML1Doc writes the OrderID. The UPDATE built below binds
            ' @OrderID to the same parameter, so one value serves both statements.
            cmNwind.Parameters.Add("@OrderID", SqlDbType.Int)
            cmNwind.Parameters(0).Direction = ParameterDirection.Input
            Dim intCounter As Integer
            cnNwind.Open()
            objTimer.Start("")
            Dim intTotal As Integer = alOrderIDs.Count
            For intCounter = 0 To intTotal - 1
                intOrderID = CInt(alOrderIDs.Item(intCounter))
                Try
                    ' CreateOrderXML1Doc replaces CommandText with its own SELECT, so the UPDATE
                    ' text must be assigned after that call returns, as the next line does.
                    strSQL = "UPDATE Orders SET OrderXML1 = N'" & CreateOrderXML1Doc(intOrderID) _
                        & "' WHERE OrderID = @OrderID; "
                    cmNwind.CommandText = strSQL
                    ' ExecuteNonQuery returns 1 for the matched row, so intRows counts successful
                    ' updates and drives the progress bar. Failed rows leave it below the bar's
                    ' maximum.
                    intRows = intRows + cmNwind.ExecuteNonQuery()
                    pbFillColumn.Value = intRows
                    If intCounter = 0 Then
                        txtOrderSQL.Text = strSQL
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    ' The loop runs on the UI thread, so the boxes refresh and DoEvents runs only
                    ' every 10 updated rows to keep the loop fast.
                    If intRows Mod 10 = 0 Then
                        txtRows.Text = intCounter.ToString
                        System.Windows.Forms.Application.DoEvents()
                    End If
                Catch xe As Exception
                    ' Rows that fail with 'Cannot create' are counted and their OrderID is listed
                    ' ahead of the message; every failure message is appended and the loop
                    ' continues.
                    If xe.Message.Contains("Cannot create") Then
                        intSizeErrors = intSizeErrors + 1
                        txtOrdersXQResult.Text = txtOrdersXQResult.Text & "OrderID: " & _
                            intOrderID.ToString
                    End If
                    txtOrdersXQResult.Text = txtOrdersXQResult.Text & xe.Message _
                        & ControlChars.NewLine
                    System.Windows.Forms.Application.DoEvents()
                End Try
            Next intCounter
            ' Clears the @OrderID added above so the next fill can add its own at index 0.
            cmNwind.Parameters.Clear()
            dblTime = objTimer.ElapsedTime()
            objTimer.Done()
            txtTime.Text = dblTime.ToString("0.000")
            cnNwind.Close()
            ' Passing 0 makes SaveAndDisplayData show the document of the last, highest OrderID.
            txtOrdersXQResult.Text = txtOrdersXQResult.Text & SaveAndDisplayData("Orders", "OrderXML1", 0)

            If chkBytes.Checked Then
                lblRowsPerSec.Text = "KB/Sec:"
                Dim dblKBytes As Double = (lngBytes / 1000.0)
                txtRows.Text = dblKBytes.ToString("#,##0.0")
                txtRowsPerSec.Text = (dblKBytes / dblTime).ToString("#0.0")
            Else
                txtRows.Text = CStr(intRows)
                txtRowsPerSec.Text = (intRows / dblTime).ToString("#0.0")
            End If
        Else
            With cmNwind
                .Parameters.Clear()
                ' AddWithValue infers the type from the first ID. The loop then only changes
                ' Value, so the same command text runs for every row.
                .Parameters.AddWithValue("@OrderID", alOrderIDs.Item(0))
                .CommandText = strSQL
                cnNwind.Open()
                objTimer.Start("")
                Dim intCounter As Integer
                Dim intTotal As Integer = alOrderIDs.Count
                For intCounter = 0 To intTotal - 1
                    intOrderID = CInt(alOrderIDs.Item(intCounter))
                    .Parameters(0).Value = intOrderID
                    Try
                        intRows = intRows + cmNwind.ExecuteNonQuery()
                        pbFillColumn.Value = intRows
                        ' Refreshes on every tenth updated row, showing the running count.
                        If intRows Mod 10 = 0 Then
                            txtRows.Text = CStr(intRows)
                            My.Application.DoEvents()
                        End If
                    Catch xe As Exception
                        txtOrdersXQResult.Text = txtOrdersXQResult.Text & xe.Message & ControlChars.NewLine
                        If xe.Message.Contains("Cannot create") Then
                            intSizeErrors = intSizeErrors + 1
                            txtOrdersXQResult.Text = txtOrdersXQResult.Text & "OrderID: " & _
                                intOrderID.ToString
                        ElseIf xe.Message.Contains("XML Validation") Then
                            txtOrdersXQResult.Text = txtOrdersXQResult.Text & xe.Message & ControlChars.NewLine
                            Exit For
                        End If
                        System.Windows.Forms.Application.DoEvents()
                    End Try
                Next intCounter
                dblTime = objTimer.ElapsedTime()
                objTimer.Done()
                txtTime.Text = dblTime.ToString("0.000")
                .Parameters.Clear()
                cnNwind.Close()

                ' Size errors are summed over the whole loop and reported once, with restart
                ' instructions, after it ends.
                If intSizeErrors > 0 Then
                    Dim strError As String _
                        = intSizeErrors.ToString & " " & strSizeError
                    MsgBox(strError, MsgBoxStyle.Critical, _
                        "Row Size Errors During Fill")
                End If
                ' Set to the highest OrderID plus one, so a last ID of 500 gives 501.
                intXML1Start = CInt(alOrderIDs.Item(alOrderIDs.Count - 1)) + 1
                txtOrdersXQResult.Text = txtOrdersXQResult.Text & SaveAndDisplayData("Orders", strColName, 0)

                ' Estimates the column size to determine doc-based speed
                lngBytes = (txtOrdersXQResult.Text.Length * intRows)
                ' The estimate above multiplies the current result box length by the row count. A
                ' 600-character document and 800 rows give 480000, shown as 480.0, and the ~ in
                ' the label marks the figure as approximate.
                If chkBytes.Checked Then
                    lblRowsPerSec.Text = "~KB/Sec:"
                    Dim dblKBytes As Double = (lngBytes / 1000.0)
                    txtRows.Text = dblKBytes.ToString("#,##0.0")
                    txtRowsPerSec.Text = (dblKBytes / dblTime).ToString("#0.0")
                Else
                    txtRows.Text = CStr(intRows)
                    txtRowsPerSec.Text = (intRows / dblTime).ToString("#0.0")
                End If
            End With

        End If

        ' Return row count
        Return intRows

    End Function

    Private Function CreateOrderXML1Doc(ByVal intOrderID As Integer) As String

        ' Retrieve row for single ID value
        Dim strSQL As String = _
            "SELECT OrderID, CustomerID, EmployeeID, OrderDate, RequiredDate, ShippedDate, " _
            & "ShipVia, Freight, ShipName, ShipAddress, ShipCity, ShipRegion, " _
            & "ShipPostalCode, ShipCountry " _
            & ControlChars.NewLine _
            & "FROM Orders WHERE OrderID = @OrderID; "

        ' Use single row data reader
        Dim xrd As SqlRecord
        With cmNwind
            .Parameters(0).Value = intOrderID
            .CommandText = strSQL
            ' An error here reaches the fill loop, which shows it and leaves the row as it was.
            xrd = .ExecuteRow()
        End With

        ' No matching row: this text is returned instead of a document and goes into the caller's
        ' UPDATE as it is.
        If xrd Is Nothing Then Return "Order is missing"

        Dim xws As New XmlWriterSettings
        Dim sb As New StringBuilder
        Dim strOrderXML1Doc As String
        With xws
            ' When the target is a StringBuilder the writer produces UTF-16 text and declares it
            ' that way, which agrees with the Unicode N'...' literal the caller wraps the document
            ' in.
            .Encoding = Encoding.Unicode
            .Indent = True
            .IndentChars = "  "
            .OmitXmlDeclaration = False
            .ConformanceLevel = System.Xml.ConformanceLevel.Document
        End With

        Dim xw As XmlWriter = XmlWriter.Create(sb, xws)
        With xw
            .WriteStartElement("Order")
            .WriteElementString("OrderID", xrd.GetInt32(0).ToString())
            .WriteElementString("CustomerID", xrd.GetString(1))
            .WriteElementString("EmployeeID", xrd.GetInt32(2).ToString())
            ' Dates are treated as local time, converted to UTC and stamped with Z. On a machine
            ' seven hours behind UTC, midnight becomes T07:00:00Z, so the stored text depends on
            ' the time zone of the machine running the fill.
            .WriteElementString("OrderDate", _
            xrd.GetDateTime(3).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
            .WriteElementString("RequiredDate", _
            xrd.GetDateTime(4).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
            If Not xrd.IsDBNull(5) Then
                .WriteElementString("ShippedDate", _
                xrd.GetDateTime(5).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
            End If
            .WriteElementString("ShipVia", xrd.GetInt32(6).ToString())
            .WriteElementString("Freight", xrd.GetDecimal(7).ToString())
            .WriteElementString("ShipName", xrd.GetString(8))
            .WriteElementString("ShipAddress", xrd.GetString(9))
            .WriteElementString("ShipCity", xrd.GetString(10))
            If Not xrd.IsDBNull(11) Then .WriteElementString("ShipRegion", xrd.GetString(11))
            If Not xrd.IsDBNull(12) Then .WriteElementString("ShipPostalCode", _
                xrd.GetString(12))
            .WriteElementString("ShipCountry", xrd.GetString(13))
            .WriteEndElement()
            .Flush()
            .Close()
        End With

        ' Return Unicode-encoded string with escaped single quotes
        strOrderXML1Doc = sb.ToString
        lngBytes = lngBytes + strOrderXML1Doc.Length
        ' Doubling quotes stops a value with an apostrophe from ending the SQL literal early: a'b
        ' becomes a''b.
        Return Replace(strOrderXML1Doc, "'", "''")
    End Function

    ' Update all Orders table rows with SalesOrder xml documents
    Private Sub btnFillOrderXML2_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) _
    Handles btnFillOrderXML2.Click
        ' Unlike OrderXML1, this fill has no server-side path. Every row is built by
        ' CreateOrderXML2Doc and stored with its own UPDATE text, whether or not a schema
        ' collection types the column.
        btnExecuteOrders.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        OrdersControlState(False)
        txtOrderSQL.Text = ""
        txtOrdersXQResult.Text = ""
        objTimer = New Stopwatch
        blnIsOrderXML2 = True
        intRows = 0
        intSizeErrors = 0
        pbFillColumn.Value = 0
        pbFillColumn.Maximum = alOrderIDs.Count
        ClearTimingData()
        My.Application.DoEvents()
        lngBytes = 0

        ' Fill doc with parameterized query
        Dim intOrderID As Integer
        Dim intCounter As Integer
        Dim strSQL As String
        ' The builder sets this parameter, and the UPDATE below binds to it for the same row.
        cmNwind.Parameters.Add("@OrderID", SqlDbType.Int)
        cmNwind.Parameters(0).Direction = ParameterDirection.Input
        cnNwind.Open()
        Dim intTotal As Integer = alOrderIDs.Count
        objTimer.Start("")
        For intCounter = 0 To intTotal - 1
            intOrderID = CInt(alOrderIDs.Item(intCounter))
            Try
                ' CreateOrderXML2Doc runs its two queries through cmNwind first, so this text is
                ' built and assigned only after it returns.
                strSQL = "UPDATE Orders " _
                    & "SET OrderXML2 = N'" _
                    & CreateOrderXML2Doc(intOrderID) _
                    & "' WHERE OrderID = @OrderID; "
                cmNwind.CommandText = strSQL
                intRows = intRows + cmNwind.ExecuteNonQuery()
                pbFillColumn.Value = intRows
                If intCounter = 0 Then
                    txtOrderSQL.Text = strSQL
                    My.Application.DoEvents()
                End If
                ' Refreshes the row box and processes UI events on every tenth updated row.
                If intRows Mod 10 = 0 Then
                    txtRows.Text = intRows.ToString
                    My.Application.DoEvents()
                End If
            Catch xe As Exception
                If xe.Message.Contains("Cannot create") Then
                    txtOrdersXQResult.Text = txtOrdersXQResult.Text & "OrderID: " & _
                        intOrderID.ToString
                    intSizeErrors = intSizeErrors + 1
                End If
                txtOrdersXQResult.Text = txtOrdersXQResult.Text & xe.Message _
                    & ControlChars.NewLine
                My.Application.DoEvents()
            End Try
        Next intCounter
        dblTime = objTimer.ElapsedTime()
        objTimer.Done()

        ' Removes the shared @OrderID so later commands start with an empty parameter collection.
        cmNwind.Parameters.Clear()
        txtTime.Text = dblTime.ToString("0.000")
        cnNwind.Close()
        If intSizeErrors > 0 Then
            Dim strError As String _
                = intSizeErrors.ToString & " " & strSizeError
            MsgBox(strError, MsgBoxStyle.Critical, _
                "Row Size Errors During Fill")
        End If
        ' Set to the highest OrderID plus one, the same way as for OrderXML1.
        intXML2Start = CInt(alOrderIDs.Item(alOrderIDs.Count - 1)) + 1
        ' intOrderID still holds the last ID the loop processed, which is the highest one, so that
        ' row's document is shown.
        txtOrdersXQResult.Text = SaveAndDisplayData("Orders", "OrderXML2", intOrderID)
        If chkBytes.Checked Then
            lblRowsPerSec.Text = "KB/Sec:"
            Dim dblKBytes As Double = (lngBytes / 1000.0)
            txtRows.Text = dblKBytes.ToString("#,##0.0")
            txtRowsPerSec.Text = (dblKBytes / dblTime).ToString("#0.0")
        Else
            txtRows.Text = CStr(intRows)
            txtRowsPerSec.Text = (intRows / dblTime).ToString("#0.0")
        End If
        Me.Cursor = Cursors.Default
        OrdersControlState(True)
        chkOrderXML2Index.Enabled = True
        btnFillOrderXML2.Focus()
    End Sub


    Private Function CreateOrderXML2Doc(ByVal intOrderID As Integer) As String
        Dim decSubTotal As Decimal
        Dim intTotalLineItems As Integer = 0
        Dim intItemsOrdered As Integer = 0
        Dim xrd As SqlRecord = Nothing
        Dim strSalesOrderNS As String
        Dim strSQL As String = Nothing
        Dim strBillToNS As String
        Dim strSalesContactNS As String
        Dim strShipToNS As String

        ' Query for multiple XML projections
        strSQL = _
            "SELECT o.OrderID, o.CustomerID, c.CompanyName, c.ContactName, " _
            & "c.ContactTitle, c.Address, c.City, c.Region, c.PostalCode, c.Country, " _
            & "c.Phone, o.EmployeeID, e.FirstName, e.LastName, e.Title, e.Extension, " _
            & "o.OrderDate, o.RequiredDate, o.ShippedDate, o.ShipVia, s.CompanyName, " _
            & "o.Freight, o.ShipName, o.ShipAddress, o.ShipCity, o.ShipRegion, " _
            & "o.ShipPostalCode, o.ShipCountry " _
            & "FROM Orders AS o, Customers AS c, Employees AS e, Shippers AS s " _
            & "WHERE o.OrderID = @OrderID " _
            & "AND c.CustomerID = o.CustomerID " _
            & "AND e.EmployeeID = o.EmployeeID " _
            & "AND s.ShipperID = o.ShipVia"

        ' Use single row data reader
        With cmNwind
            ' The inner joins need a matching customer, employee and shipper, otherwise no row
            ' comes back. The code treats a Nothing record as that case and returns 'Order is
            ' missing'.
            .Parameters(0).Value = intOrderID
            .CommandText = strSQL
            xrd = .ExecuteRow()
        End With

        If xrd Is Nothing Then Return "Order is missing"

        Dim sb As New StringBuilder
        Dim xws As New XmlWriterSettings
        Dim strBaseNS As String
        With xws
            .Encoding = Encoding.Unicode
            .Indent = True
            .IndentChars = "  "
            .OmitXmlDeclaration = False
            .ConformanceLevel = System.Xml.ConformanceLevel.Document
        End With
        Dim xw As XmlWriter = XmlWriter.Create(sb, xws)
        ' The four namespace URIs all share this base and end with the part name they cover.
        strBaseNS = "http://www.northwind.com/schemas/"
        strSalesOrderNS = strBaseNS & "SalesOrder"
        strBillToNS = strBaseNS & "BillTo"
        strSalesContactNS = strBaseNS & "SalesContact"
        strShipToNS = strBaseNS & "ShipTo"
        With xw
            ' Header values are attributes in the nwso namespace. PaymentID, CurrencyID and FobID
            ' are fixed at 1, as are the Terms and Shipment texts written below.
            .WriteStartElement("nwso", "SalesOrder", strSalesOrderNS)
            .WriteAttributeString("nwso", "OrderID", strSalesOrderNS, xrd.GetInt32(0).ToString())
            .WriteAttributeString("nwso", "OrderDate", strSalesOrderNS, _
                xrd.GetDateTime(16).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
            .WriteAttributeString("nwso", "CustomerID", strSalesOrderNS, xrd.GetString(1))
            .WriteAttributeString("nwso", "EmployeeID", strSalesOrderNS, xrd.GetInt32(11).ToString())
            .WriteAttributeString("nwso", "PaymentID", strSalesOrderNS, "1")
            .WriteAttributeString("nwso", "CurrencyID", strSalesOrderNS, "1")
            .WriteAttributeString("nwso", "FobID", strSalesOrderNS, "1")
            .WriteAttributeString("nwso", "ShipperID", strSalesOrderNS, xrd.GetInt32(19).ToString())
            .WriteElementString("nwso", "SalesOrderNumber", strSalesOrderNS, xrd.GetInt32(0).ToString())
            .WriteElementString("nwso", "SalesOrderDate", strSalesOrderNS, _
            xrd.GetDateTime(16).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
            .WriteStartElement("nwso", "Terms", strSalesOrderNS)
            .WriteElementString("nwso", "Payment", strSalesOrderNS, "Net 30 Days")
            .WriteElementString("nwso", "Currency", strSalesOrderNS, "US$")
            .WriteEndElement()
            .WriteStartElement("nwso", "Shipment", strSalesOrderNS)
            .WriteElementString("nwso", "FOB", strSalesOrderNS, "Redmond, WA")
            .WriteElementString("nwso", "Shipper", strSalesOrderNS, xrd.GetString(20))
            ' Freight is written with two decimals here and again in the Summary.
            .WriteElementString("nwso", "EstimatedFreight", strSalesOrderNS, xrd.GetDecimal(21).ToString("#0.00"))
            .WriteEndElement()
            .WriteStartElement("nwbt", "BillTo", strBillToNS)
            .WriteElementString("nwbt", "Name", strBillToNS, xrd.GetString(2))
            .WriteElementString("nwbt", "Address", strBillToNS, xrd.GetString(5))
            .WriteElementString("nwbt", "City", strBillToNS, xrd.GetString(6))
            ' Region and PostalCode are always written, as empty elements when NULL, unlike the
            ' OrderXML1 document, which omits NULL elements.
            If xrd.IsDBNull(7) Then
                .WriteElementString("nwbt", "Region", strBillToNS, "")
            Else
                .WriteElementString("nwbt", "Region", strBillToNS, xrd.GetString(7))
            End If
            If xrd.IsDBNull(8) Then
                .WriteElementString("nwbt", "PostalCode", strBillToNS, "")
            Else
                .WriteElementString("nwbt", "PostalCode", strBillToNS, xrd.GetString(8))
            End If
            .WriteElementString("nwbt", "Country", strBillToNS, xrd.GetString(9))
            .WriteStartElement("nwbt", "Buyer", strBillToNS)
            .WriteElementString("nwbt", "Name", strBillToNS, xrd.GetString(3))
            .WriteElementString("nwbt", "Title", strBillToNS, xrd.GetString(4))
            .WriteElementString("nwbt", "Phone", strBillToNS, xrd.GetString(10))
            ' Create an e-mail address for the buyer
            Dim strEmail As String
            ' The buyer address is the contact name with spaces turned into underscores, followed
            ' by a fixed domain.
            strEmail = xrd.GetString(3)
            strEmail = Replace(strEmail, " ", "_") & "@mail.msn.com"
            .WriteElementString("nwbt", "EMail", strBillToNS, strEmail)
            ' Ticks has 18 digits for present-day clocks, so dropping the first 12 leaves six
            ' digits. The value depends on when the call runs, not on the order.
            .WriteElementString("nwbt", "PurchaseOrder", strBillToNS, _
                Now.Ticks.ToString.Substring(12))
            .WriteEndElement()
            .WriteEndElement()
            .WriteStartElement("nwsc", "SalesContact", strSalesContactNS)
            Dim strFullName As String
            strFullName = xrd.GetString(12) & " " & xrd.GetString(13)
            .WriteElementString("nwsc", "Name", strSalesContactNS, strFullName)
            .WriteElementString("nwsc", "Title", strSalesContactNS, xrd.GetString(14))
            Dim strPhoneExt As String
            ' The phone number is a fixed prefix followed by the employee's extension.
            strPhoneExt = "(925) 555-8081 X" & xrd.GetString(15)
            .WriteElementString("nwsc", "Phone", strSalesContactNS, strPhoneExt)
            ' Uses the first initial plus the last name, both lowercased. First name 'Ab' and last
            ' name 'Cd' give 'acd' before the fixed domain.
            strEmail = xrd.GetString(12).Substring(0, 1).ToLower & _
                xrd.GetString(13).ToLower & "@northwind.com"
            .WriteElementString("nwsc", "EMail", strSalesContactNS, strEmail)
            .WriteEndElement()
            .WriteStartElement("nwso", "OrderDates", strSalesOrderNS)
            .WriteElementString("nwso", "OrderDate", strSalesOrderNS, _
                xrd.GetDateTime(16).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
            .WriteElementString("nwso", "RequiredDate", strSalesOrderNS, _
                xrd.GetDateTime(17).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
            .WriteEndElement()
            .WriteStartElement("nwst", "ShipTo", strShipToNS)
            .WriteElementString("nwst", "Name", strShipToNS, xrd.GetString(22))
            .WriteElementString("nwst", "Address", strShipToNS, xrd.GetString(23))
            .WriteElementString("nwst", "City", strShipToNS, xrd.GetString(24))
            If xrd.IsDBNull(25) Then
                .WriteElementString("nwst", "Region", strShipToNS, "")
            Else
                .WriteElementString("nwst", "Region", strShipToNS, xrd.GetString(25))
            End If
            If xrd.IsDBNull(26) Then
                .WriteElementString("nwst", "PostalCode", strShipToNS, "")
            Else
                .WriteElementString("nwst", "PostalCode", strShipToNS, xrd.GetString(26))
            End If
            .WriteElementString("nwst", "Country", strShipToNS, xrd.GetString(27))
            .WriteEndElement()
            ' LineItems is left open here and closed after the detail rows are written, so the
            ' writer is partway through the document while the second query runs.
            .WriteStartElement("nwso", "LineItems", strSalesOrderNS)
        End With

        ' The OrderID is concatenated as an integer string, so this query does not use the
        ' @OrderID parameter that stays attached to the shared command.
        strSQL = "SELECT d.ProductID, p.ProductName, p.QuantityPerUnit, " _
            & "d.Quantity, d.UnitPrice, d.Discount " _
            & "FROM [Order Details] AS d, Products AS p " _
            & "WHERE d.OrderID = " & CStr(xrd.GetInt32(0)) _
            & " AND p.ProductID = d.ProductID"

        cmNwind.CommandText = strSQL
        Dim lineItemRdr As SqlDataReader = cmNwind.ExecuteReader()

        With lineItemRdr
            ' An order with no detail rows returns an empty string, so the caller's UPDATE stores
            ' N'' for that row instead of a document.
            If .HasRows = True Then
                ' Write all line item rows
                Do While .Read()
                    ' ItemID and ItemNumber both count from 1 in the order the rows are read.
                    intTotalLineItems += 1
                    xw.WriteStartElement("nwso", "LineItem", strSalesOrderNS)
                    xw.WriteAttributeString("nwso", "OrderID", strSalesOrderNS, xrd.GetInt32(0).ToString())
                    xw.WriteAttributeString("nwso", "ProductID", strSalesOrderNS, .GetInt32(0).ToString())
                    xw.WriteAttributeString("nwso", "ItemID", strSalesOrderNS, intTotalLineItems.ToString)
                    xw.WriteElementString("nwso", "ItemNumber", strSalesOrderNS, intTotalLineItems.ToString)
                    xw.WriteElementString("nwso", "Ordered", strSalesOrderNS, .GetInt16(3).ToString)
                    xw.WriteElementString("nwso", "SKU", strSalesOrderNS, .GetInt32(0).ToString)
                    xw.WriteElementString("nwso", "Product", strSalesOrderNS, .GetString(1))
                    xw.WriteElementString("nwso", "Package", strSalesOrderNS, .GetString(2))
                    xw.WriteElementString("nwso", "ListPrice", strSalesOrderNS, .GetDecimal(4).ToString("#0.00"))
                    ' Calculate and write the extended price
                    Dim decDiscount As Decimal = CDec(.GetValue(5))
                    xw.WriteElementString("nwso", "Discount", strSalesOrderNS, _
                        (100 * CDec(.GetValue(5))).ToString("#0.0"))
                    Dim decExtended As Decimal
                    decExtended = (.GetInt16(3) * .GetDecimal(4)) _
                        * (1 - decDiscount)
                    xw.WriteElementString("nwso", "Extended", strSalesOrderNS, decExtended.ToString("0.00"))
                    xw.WriteEndElement()
                    ' ItemsOrdered sums the quantities, and Subtotal sums the Extended values.
                    intItemsOrdered += .GetInt16(3)
                    decSubTotal += decExtended
                Loop
                .Close()
            Else
                .Close()
                Return ""
            End If
        End With

        With xw
            ' Closes LineItems, which was opened before the detail query ran.
            .WriteEndElement()
            .WriteStartElement("nwso", "Summary", strSalesOrderNS)
            .WriteElementString("nwso", "ItemsOrdered", strSalesOrderNS, intItemsOrdered.ToString)
            .WriteElementString("nwso", "Subtotal", strSalesOrderNS, decSubTotal.ToString("0.00"))
            .WriteElementString("nwso", "EstimatedFreight", strSalesOrderNS, xrd.GetDecimal(21).ToString("0.00"))
            Dim decTotal As Decimal
            ' Total is the line-item subtotal plus freight, so 142.80 plus 32.38 gives 175.18.
            decTotal = decSubTotal + xrd.GetDecimal(21)
            .WriteElementString("nwso", "Total", strSalesOrderNS, decTotal.ToString("0.00"))
            .WriteEndElement()
            .WriteEndElement()
            .Flush()
            .Close()
        End With
        ' Return Unicode-encoded string with escaped single quotes
        Dim strOrderXML2Doc As String = sb.ToString
        lngBytes = lngBytes + strOrderXML2Doc.Length
        Return Replace(strOrderXML2Doc, "'", "''")
    End Function


#End Region

#Region " Display Methods "

    ''' <summary>
    ''' Fetches one stored document, writes it indented to StartupPath\&lt;column&gt;.xml and
    ''' returns the file text. The row is intOrderID when that is positive. Otherwise it is the
    ''' last, highest ID in alOrderIDs for column names containing 'Order', and any other name
    ''' selects every row. An empty file returns a message built from intOrderID + 1, and errors
    ''' return 'Error: ' plus the message.
    ''' </summary>
    Private Function SaveAndDisplayData(ByVal strTableName As String, _
        ByVal strColName As String, ByVal intOrderID As Integer) As String
        Try
            Dim rdrXML As XmlReader
            Dim strFile As String = Application.StartupPath & "\" & strColName & ".xml"
            Dim strSelect As String = "SELECT " & strColName _
                & " FROM " & strTableName
            If intOrderID > 0 Then
                strSelect = strSelect & " WHERE OrderID = " _
                    & intOrderID.ToString & "; "
            ElseIf strColName.Contains("Order") Then
                strSelect = strSelect & " WHERE OrderID = " _
                    & alOrderIDs.Item(alOrderIDs.Count - 1).ToString & "; "
            End If

            cmNwind.CommandText = strSelect
            cnNwind.Open()
            ' ExecuteXmlReader streams the xml value. MoveToContent skips to its root element
            ' before WriteNode copies it into the file with indentation.
            rdrXML = cmNwind.ExecuteXmlReader()
            Using xwst As New XmlTextWriter(strFile, Encoding.Unicode)
                xwst.Formatting = Formatting.Indented
                rdrXML.MoveToContent()
                xwst.WriteNode(rdrXML, False)
                xwst.Flush()
                xwst.Close()
            End Using
            rdrXML.Close()
            cnNwind.Close()
            If System.IO.File.Exists(strFile) Then
                Dim strLine As String = _
                    System.IO.File.ReadAllText(strFile)
                If strLine.Length = 0 Then
                    Return "Can't find OrderID " & (intOrderID + 1).ToString & _
                    ". Use the FillSalesOrders project to add more SalesOrder table rows."
                Else
                    Return strLine
                End If
            Else
                Return "Can't find '" & strFile & "' file."
            End If
        Catch ex As Exception
            Return "Error: " & ex.Message
        Finally
            cnNwind.Close()
        End Try
    End Function

#End Region

#Region "Index Handlers and Methods"

    ''' <summary>
    ''' Checking the box binds OrderXML1 to OrderXML1SchemaColl and shows the schema; unchecking it
    ''' returns the column to untyped xml. Both paths drop and re-add the column, which deletes its
    ''' documents and its XML indexes. If the Index box is still checked, the user either rebuilds
    ''' the indexes now on the empty column or defers them, in which case the box is unchecked with
    ''' the bypass set. A bypassed event clears the flag, so the flag covers only one event.
    ''' </summary>
    Private Sub chkOrderXML1Schema_CheckedChanged(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles chkOrderXML1Schema.CheckedChanged
        If blnBypassHandler Then
            blnBypassHandler = False
            Exit Sub
        Else
            btnExecuteOrders.Enabled = False
            Me.Cursor = Cursors.WaitCursor
            txtOrderSQL.Text = ""
            txtOrdersXQResult.Text = ""
            Dim strTableName As String
            strTableName = "Orders"
            If chkOrderXML1Schema.Checked Then
                ' Return CREATE statement, read and display schema
                txtOrderSQL.Text = CreateXmlSchemaCollection(strTableName, "OrderXML1")
                ' An empty namespace reads the whole collection unfiltered.
                txtOrdersXQResult.Text = ReadXmlSchemaCollection("OrderXML1", "") & _
                    ControlChars.NewLine
            Else
                txtOrderSQL.Text = DropXmlSchemaCollection(strTableName, "OrderXML1")
            End If
            If chkOrderXML1Index.Checked Then
                Dim strIdxPrompt As String
                strIdxPrompt = "Repopulating the " & strTableName _
                    & "'s OrderXML1 column is faster without indexes." & _
                    ControlChars.NewLine & ControlChars.NewLine & _
                    "Do you want to defer adding indexes until after adding " & _
                    "documents?"
                If MsgBox(strIdxPrompt, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, _
                "The Dropped xml Column had Indexes") = MsgBoxResult.No Then
                    CreateOrderXMLIndexes(strTableName, "OrderXML1")
                Else
                    ' The Index handler does not clear the flag itself, so it is reset right after
                    ' the change.
                    blnBypassHandler = True
                    chkOrderXML1Index.Checked = False
                    blnBypassHandler = False
                End If
            End If
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the OrderXML1 handler. The OrderXML2 collection holds four schemas, one per
    ''' namespace, so each is read and appended separately.
    ''' </summary>
    Private Sub chkOrderXML2Schema_CheckedChanged(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles chkOrderXML2Schema.CheckedChanged
        If blnBypassHandler Then
            blnBypassHandler = False
            Exit Sub
        Else
            btnExecuteOrders.Enabled = False
            Me.Cursor = Cursors.WaitCursor
            txtOrderSQL.Text = ""
            txtOrdersXQResult.Text = ""
            Dim strTableName As String
            strTableName = "Orders"

            If chkOrderXML2Schema.Checked Then
                ' Return CREATE statement, read and display schemas
                txtOrderSQL.Text = CreateXmlSchemaCollection(strTableName, "OrderXML2")
                ' Each call rewrites OrderXML2SchemaColl.xsd, so after these four calls the file
                ' holds only the ShipTo schema while the text box holds all four.
                txtOrdersXQResult.Text = ReadXmlSchemaCollection("OrderXML2", _
                    "http://www.northwind.com/schemas/SalesOrder")
                txtOrdersXQResult.Text = txtOrdersXQResult.Text & ReadXmlSchemaCollection("OrderXML2", _
                    "http://www.northwind.com/schemas/BillTo")
                txtOrdersXQResult.Text = txtOrdersXQResult.Text & ReadXmlSchemaCollection("OrderXML2", _
                    "http://www.northwind.com/schemas/SalesContact")
                txtOrdersXQResult.Text = txtOrdersXQResult.Text & ReadXmlSchemaCollection("OrderXML2", _
                    "http://www.northwind.com/schemas/ShipTo") & ControlChars.NewLine
            Else
                txtOrderSQL.Text = DropXmlSchemaCollection(strTableName, "OrderXML2")
            End If
            If chkOrderXML2Index.Checked Then
                Dim strIdxPrompt As String
                strIdxPrompt = "Repopulating the " & strTableName _
                    & "'s OrderXML2 column is faster without indexes." & _
                    ControlChars.NewLine & ControlChars.NewLine & _
                    "Do you want to defer adding indexes until after adding " & _
                    "documents?"
                If MsgBox(strIdxPrompt, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, _
                "The Dropped xml Column had Indexes") = MsgBoxResult.No Then
                    CreateOrderXMLIndexes(strTableName, "OrderXML2")
                Else
                    blnBypassHandler = True
                    chkOrderXML2Index.Checked = False
                    blnBypassHandler = False
                End If
            End If
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Reads the schemas of &lt;column&gt;SchemaColl with xml_schema_namespace, filtered by
    ''' targetNamespace unless strNamespace is empty. It saves them indented as
    ''' StartupPath\&lt;column&gt;SchemaColl.xsd and returns the file text. Errors, such as a
    ''' collection that does not exist, return the exception message.
    ''' </summary>
    Private Function ReadXmlSchemaCollection(ByVal strColName As String, _
        ByVal strNamespace As String) As String
        Dim xrd As XmlReader
        Dim strFile As String
        Dim strSelect As String
        Try
            strSelect = "SELECT xml_schema_namespace(N'dbo',N'" _
                & strColName & "SchemaColl')"
            If strNamespace.Length > 0 Then
                ' Filter the schemas by target namespace
                strSelect = strSelect & ".query('/xs:schema[@targetNamespace=""" _
                    & strNamespace & """]')"
            End If
            cmNwind.CommandText = strSelect
            cnNwind.Open()
            xrd = cmNwind.ExecuteXmlReader()
            strFile = Application.StartupPath _
                & "\" & strColName & "SchemaColl.xsd"
            ' Save the schema to a file
            Using xwst As New XmlTextWriter(strFile, Encoding.Unicode)
                xwst.Formatting = Formatting.Indented
                xrd.MoveToContent()
                xwst.WriteNode(xrd, False)
                xwst.Flush()
                xwst.Close()
            End Using
            xrd.Close()
            If File.Exists(strFile) Then
                Return File.ReadAllText(strFile)
            Else
                Return strSelect & ControlChars.NewLine & " did not find a schema."
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            cnNwind.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the schema from StartupPath\&lt;column&gt;.xsd. It drops the column's XML indexes,
    ''' then runs one batch that drops the column, creates &lt;column&gt;SchemaColl from the file
    ''' text, and adds the column back typed by that collection. DOCUMENT makes each value a single
    ''' document with one root element. Dropping the column discards its data, so the returned text
    ''' starts with a repopulate hint. A missing file returns a message and changes nothing.
    ''' </summary>
    Private Function CreateXmlSchemaCollection(ByVal strTableName As String, _
        ByVal strColName As String) As String
        Dim strSQL As String = Nothing
        Dim strFile As String
        Dim strSchema As String
        Try
            ' Open the XSD file
            strFile = Application.StartupPath & "\" & strColName & ".xsd"
            If File.Exists(strFile) Then
                strSchema = File.ReadAllText(strFile)

                ' Indexes go first because the column cannot be dropped while XML indexes exist on
                ' it; False closes the connection afterward.
                DropXMLIndexes(strTableName, strColName, False)

                strSQL = "ALTER TABLE " & strTableName _
                    & " DROP COLUMN " & strColName & "; " & ControlChars.NewLine
                strSQL = strSQL & "CREATE XML SCHEMA COLLECTION " _
                    & strColName & "SchemaColl " & ControlChars.NewLine
                ' Doubling single quotes lets the schema text sit inside the N'...' literal.
                strSQL = strSQL & "AS N'" & Replace(strSchema, "'", "''") & "'; " & ControlChars.NewLine
                strSQL = strSQL _
                    & "ALTER TABLE " & strTableName & " ADD " _
                    & strColName & " xml (DOCUMENT " & strColName _
                    & "SchemaColl) NULL; "
                ' Replace tabs with spaces
                strSQL = Replace(strSQL, vbTab, "  ")
                cmNwind.CommandText = strSQL
                If cnNwind.State <> ConnectionState.Open Then cnNwind.Open()
                Dim intValue As Integer
                ' Return value of -1 indicates success
                intValue = cmNwind.ExecuteNonQuery()
                ' DDL statements report no affected rows, so -1 is the value the code expects when
                ' the batch succeeds.
                If intValue = -1 Then
                    cnNwind.Close()
                    ' Return the executed SQL
                    Return "-- Click Fill " & strColName & " to repopulate the column" _
                        & ControlChars.NewLine & strSQL
                Else
                    cnNwind.Close()
                    Return "Error"
                End If
            Else
                Return "File '" & strFile & "' is missing."
            End If
        Catch xe As Exception
            Return xe.Message
        Finally
            cnNwind.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checking the box creates the primary index plus the secondary indexes whose boxes are
    ''' checked, then shows leaf-level stats; unchecking it drops all four. The bypass flag is read
    ''' here but not cleared, so code that sets it must clear it.
    ''' </summary>
    Private Sub chkOrderXML1Index_CheckedChanged(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles chkOrderXML1Index.CheckedChanged
        If blnBypassHandler Then
            Exit Sub
        Else
            btnExecuteOrders.Enabled = False
            blnGetIndexStats = True
            txtOrderSQL.Text = ""
            txtOrdersXQResult.Text = ""

            Dim strTableName As String
            strTableName = "Orders"
            If chkOrderXML1Index.Checked Then
                txtOrderSQL.Text = CreateOrderXMLIndexes(strTableName, "OrderXML1")
                txtOrdersXQResult.Text = GetXMLIndexStats(strTableName, "OrderXML1")
                ' When no stats row names pidx_OrderXML1, a note is added saying stats appear only
                ' after documents are added.
                If txtOrdersXQResult.Text.Contains("pidx_OrderXML1") = False Then
                    txtOrdersXQResult.Text = txtOrdersXQResult.Text & _
                        "Index Name: ?idx_OrderXML1 stats won't appear " _
                        & "until you add some XML content."
                End If
            Else
                txtOrderSQL.Text = DropXMLIndexes(strTableName, "OrderXML1", False)
            End If
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the OrderXML1 Index handler, using the OrderXML2 index names and secondary
    ''' boxes.
    ''' </summary>
    Private Sub chkOrderXML2Index_CheckedChanged(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles chkOrderXML2Index.CheckedChanged
        If blnBypassHandler Then
            Exit Sub
        Else
            btnExecuteOrders.Enabled = False
            blnGetIndexStats = True
            txtOrderSQL.Text = ""
            txtOrdersXQResult.Text = ""
            Dim strTableName As String
            strTableName = "Orders"
            If chkOrderXML2Index.Checked Then
                txtOrderSQL.Text = CreateOrderXMLIndexes(strTableName, "OrderXML2")
                txtOrdersXQResult.Text = GetXMLIndexStats(strTableName, "OrderXML2")
                If txtOrdersXQResult.Text.Contains("pidx_OrderXML2") = False Then
                    txtOrdersXQResult.Text = txtOrdersXQResult.Text & _
                        "Index Name: ?idx_OrderXML2 stats won't appear " _
                        & "until you add some XML content."
                End If
            Else
                txtOrderSQL.Text = DropXMLIndexes(strTableName, "OrderXML2", False)
            End If
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Builds one batch: the primary XML index pidx_&lt;column&gt;, then each PATH, VALUE or
    ''' PROPERTY secondary index whose box for that column is checked. Each secondary is built USING
    ''' XML INDEX on the primary, which is why the primary comes first in the batch. The batch runs
    ''' with a 300-second timeout and is timed into txtTime. Finally restores the 30-second timeout,
    ''' the controls and the cursor. Returns the executed SQL, or the error message followed by the
    ''' SQL.
    ''' </summary>
    Private Function CreateOrderXMLIndexes(ByVal strTableName As String, _
        ByVal strColName As String) As String
        OrdersControlState(False)
        ClearTimingData()
        objTimer = New Stopwatch
        Me.Cursor = Cursors.WaitCursor
        My.Application.DoEvents()
        Dim strSQL As String = Nothing
        cmNwind.CommandTimeout = 300
        Try
            ' Primary index, then the selected secondary indexes
            strSQL = "CREATE PRIMARY XML INDEX pidx_" & strColName _
                & " ON " & strTableName & " (" & strColName & "); " & _
                ControlChars.NewLine
            ' The column name picks which boxes apply: names containing XML1 read the OrderXML1
            ' boxes, and names containing XML2 read the OrderXML2 boxes.
            If (strColName.Contains("XML1") And chkOrderXML1IndexPath.Checked) Or _
                   (strColName.Contains("XML2") And chkOrderXML2IndexPath.Checked) Then
                strSQL = strSQL & "CREATE XML INDEX sidx_" _
                    & "path_" & strColName _
                    & " ON " & strTableName & " (" & strColName _
                    & ") USING XML INDEX pidx_" & strColName & " FOR PATH; " & _
                    ControlChars.NewLine
            End If
            If (strColName.Contains("XML1") And chkOrderXML1IndexValue.Checked) Or _
                    (strColName.Contains("XML2") And chkOrderXML2IndexValue.Checked) Then
                strSQL = strSQL & "CREATE XML INDEX sidx_" _
                            & "value_" & strColName _
                            & " ON " & strTableName & " (" & strColName _
                            & ") USING XML INDEX pidx_" & strColName & " FOR VALUE; " & _
                            ControlChars.NewLine
            End If
            If (strColName.Contains("XML1") And chkOrderXML1IndexProp.Checked) Or _
                    (strColName.Contains("XML2") And chkOrderXML2IndexProp.Checked) Then
                strSQL = strSQL & "CREATE XML INDEX sidx_" _
                        & "prop_" & strColName _
                        & " ON " & strTableName & " (" & strColName _
                        & ") USING XML INDEX pidx_" & strColName & " FOR PROPERTY; " & _
                        ControlChars.NewLine
            End If
            cmNwind.CommandText = strSQL
            If cnNwind.State <> ConnectionState.Open Then cnNwind.Open()
            objTimer.Start("")
            cmNwind.ExecuteNonQuery()
            txtTime.Text = objTimer.ElapsedTime().ToString("#0.000")
            objTimer.Done()
            cnNwind.Close()
            Return "-- Click Fill " & strColName & " to repopulate the Orders column" _
                & ControlChars.NewLine & strSQL
        Catch ex As Exception
            Return ex.Message & ControlChars.NewLine & ControlChars.NewLine & strSQL
        Finally
            cnNwind.Close()
            cmNwind.CommandTimeout = 30
            OrdersControlState(True)
            Me.Cursor = Cursors.Default
        End Try
    End Function

    ' Returns leaf-level statistics of the table's indexes
    Private Function GetXMLIndexStats(ByVal strTableName As String, _
            ByVal strColName As String) As String
        Try
            Dim rdr As SqlDataReader
            Dim strSQL As String
            ' Requests DETAILED stats for the table and all its indexes, then keeps only rows
            ' whose column 6 reads LEAF. Ordinals 1, 3, 10 and 7 are formatted as name, type, page
            ' count and average fragmentation. No matching rows returns Nothing.
            strSQL = "SELECT * FROM sys.dm_db_index_physical_stats ('" _
                & strTableName & "', '*' , DEFAULT, 'DETAILED')"
            Dim strResults As String = Nothing
            cmNwind.CommandText = strSQL
            cnNwind.Open()
            rdr = cmNwind.ExecuteReader()
            With rdr
                If .HasRows Then
                    Do While .Read()
                        If .IsDBNull(6) = False AndAlso .GetString(6) = "LEAF" Then
                            strResults = strResults & "Index Name: " & .GetString(1) _
                                & ", Type: " & .GetString(3) & ", Pages: " _
                                & .GetInt64(10).ToString("#,##0") _
                                & ", Avg. Frag: " & .GetDouble(7).ToString("#0.00") _
                                & "%"
                            strResults = strResults & ControlChars.NewLine
                        End If
                    Loop
                End If
                .Close()
            End With
            cnNwind.Close()
            blnGetIndexStats = False
            Return strResults
        Catch ex As Exception
            Return ex.Message
        Finally
            cnNwind.Close()
        End Try
    End Function

#End Region

#Region " Xquery "

    ''' <summary>
    ''' The boxes are cleared before chkBytes is unchecked. If that change fires
    ''' chkBytes_CheckedChanged, the handler finds txtTime empty and only relabels instead of
    ''' recomputing from old figures.
    ''' </summary>
    Private Sub ClearTimingData()
        txtRows.Text = ""
        txtTime.Text = ""
        txtRowsPerSec.Text = ""
        chkBytes.Checked = False
    End Sub

    ''' <summary>
    ''' Loads a sample query into the editable box and enables Execute. CheckedChanged also fires
    ''' when this button loses its selection, and the handler does not test Checked.
    ''' </summary>
    Private Sub rbXQuery1_CheckedChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles rbXQuery1.CheckedChanged

        txtOrdersXQResult.Text = ""
        txtOrderSQL.Text = "-- Uses the 'exists' method as a WHERE clause qualifier" & _
            ControlChars.NewLine & ControlChars.NewLine

        ' exist() returns 1 when the path matches, so only orders shipped to the USA are returned,
        ' each as its whole Order element.
        txtOrderSQL.Text = txtOrderSQL.Text & _
            "SELECT OrderXML1.query('for $Result in " _
            & "/Order return $Result') " _
            & "FROM Orders WHERE OrderXML1.exist('/Order[data(ShipCountry)=""USA""]') = 1;" & strClick
        btnExecuteOrders.Enabled = True
    End Sub

    Private Sub rbXQuery2_CheckedChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles rbXQuery2.CheckedChanged
        ' Clears the result box and starts the query text with comment lines describing the
        ' sample.
        txtOrdersXQResult.Text = ""
        txtOrderSQL.Text = "-- Uses xs:date and multiple WHERE criteria for a date range" & _
            " (tests secondary indexes)" & ControlChars.NewLine & _
        "-- Adds renamed fields from the Customers table with a value-based join, sql:column," & _
            ControlChars.NewLine & _
        "-- and an if ... then ... else conditional expression " & ControlChars.NewLine & ControlChars.NewLine

        ' The namespace URIs declared here must match those CreateOrderXML2Doc writes, or the
        ' paths match nothing. sql:column brings Customers.Phone and Fax into the built element,
        ' and the ShipFax element appears only when Fax is not empty. value() extracts the
        ' CustomerID attribute to join each document to its Customers row, and the date range
        ' compares the OrderDate attribute as xs:dateTime.
        txtOrderSQL.Text = txtOrderSQL.Text & _
            "SELECT OrderXML2.query('declare namespace nwso=""http://www.northwind.com/schemas/SalesOrder"" " & _
            "declare namespace nwbt=""http://www.northwind.com/schemas/BillTo""; " & _
            "for $Result in /nwso:SalesOrder return " & ControlChars.NewLine & _
            "<SalesOrder>" & ControlChars.NewLine & _
            "  <SalesOrderDate>{data($Result/@nwso:OrderDate)}</SalesOrderDate>" _
            & ControlChars.NewLine & _
            "  <SalesOrderNum>{data($Result/@nwso:OrderID)}</SalesOrderNum>" _
            & ControlChars.NewLine & _
            "  <Name>{data($Result/nwbt:BillTo/nwbt:Name)}</Name>" _
            & ControlChars.NewLine & _
            "  <ShipPhone>{sql:column(""Customers.Phone"")}</ShipPhone>" _
            & ControlChars.NewLine & _
            "  {if (not(empty(sql:column(""Customers.Fax"")))) then" & ControlChars.NewLine & _
            "     <ShipFax>{sql:column(""Customers.Fax"")}</ShipFax>" & ControlChars.NewLine & _
            "   else ()} " & ControlChars.NewLine & _
            "</SalesOrder>') " & ControlChars.NewLine & _
            "FROM Orders, Customers " & _
            "WHERE " & ControlChars.NewLine & _
            "OrderXML2.exist('declare namespace nwso=" & _
            """http://www.northwind.com/schemas/SalesOrder""; " & ControlChars.NewLine & _
            "/nwso:SalesOrder/@nwso:OrderDate[.>= xs:dateTime(""1996-07-10T00:00:00Z"") " & _
            "and " & ControlChars.NewLine & _
            "  .<= xs:dateTime(""1997-07-10T00:00:00Z"")]') = 1 AND " & ControlChars.NewLine & _
            "Customers.CustomerID = " & _
            "OrderXML2.value('declare namespace nwso=""http://www.northwind.com/schemas/SalesOrder"";" & ControlChars.NewLine & _
            "(/nwso:SalesOrder/@nwso:CustomerID)[1]', 'nvarchar(5)'); " & strClick
        btnExecuteOrders.Enabled = True
    End Sub

    Private Sub rbXQuery3_CheckedChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles rbXQuery3.CheckedChanged
        txtOrdersXQResult.Text = ""
        txtOrderSQL.Text = "-- Examples of count, sum, average, round, concat, and string functions " _
             & ControlChars.NewLine & ControlChars.NewLine

        ' count, sum and avg work on each document's Extended values, and round and concat add a $
        ' sign. Extended values 142.80 and 57.20 give count 2, $200 and $100.
        txtOrderSQL.Text = txtOrderSQL.Text & _
            "SELECT OrderXML2.query('declare namespace nwso=""http://www.northwind.com/schemas/SalesOrder""; " _
            & "for $Result in /nwso:SalesOrder return " & ControlChars.NewLine & _
            "<SalesOrder> " & ControlChars.NewLine & _
            "<SalesOrderNum>{data($Result/@nwso:OrderID)}</SalesOrderNum> " & _
        ControlChars.NewLine & _
            "<SalesOrderDate>{data($Result/@nwso:OrderDate)}</SalesOrderDate> " & _
        ControlChars.NewLine & _
            "<LineItemsCount>{count($Result/nwso:LineItems/nwso:LineItem)}</LineItemsCount> " & _
        ControlChars.NewLine & _
            "<LineItemsValue>" & ControlChars.NewLine & _
            "{concat(""$"", xs:string(round(sum($Result/nwso:LineItems/" & _
            "nwso:LineItem/nwso:Extended))))} " & ControlChars.NewLine & _
            "</LineItemsValue> " & ControlChars.NewLine & _
            "<LineItemsAverage> " & ControlChars.NewLine & _
            "{concat(""$"", xs:string(round(avg($Result/nwso:LineItems/" & _
            "nwso:LineItem/nwso:Extended))))} " & ControlChars.NewLine & _
            "</LineItemsAverage> " & ControlChars.NewLine & _
            "</SalesOrder>') FROM Orders; " & strClick

        btnExecuteOrders.Enabled = True
    End Sub

    Private Sub rbXQueryClear_CheckedChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles rbXQueryClear.CheckedChanged
        txtOrdersXQResult.Text = ""
        ' Leaves only SQL comment lines as a prompt for a pasted or typed expression.
        txtOrderSQL.Text = "-- Paste an XQuery expression from the XQuery.txt file in the ...\bin folder" & _
            ControlChars.NewLine & _
            "-- or type your own XQuery expression below." & ControlChars.NewLine + ControlChars.NewLine
        btnExecuteOrders.Enabled = True
    End Sub

#Region " Demo XQuery Execution Handlers"

    ''' <summary>
    ''' The query text is saved first because TestOrderXMLDocuments may run the fill handlers, which
    ''' overwrite txtOrderSQL; it is put back afterward. Text of 10 characters or fewer counts as no
    ''' query. Results are wrapped in a SalesOrders root with a progress maximum of 830 rows, and
    ''' the connection is closed afterward.
    ''' </summary>
    Private Sub btnExecuteOrders_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles btnExecuteOrders.Click
        Dim strXQL As String = txtOrderSQL.Text
        TestOrderXMLDocuments()
        txtOrderSQL.Text = ""
        My.Application.DoEvents()
        btnExecuteOrders.Enabled = True
        txtOrderSQL.Text = strXQL
        If txtOrderSQL.Text.Length > 10 Then
            txtOrdersXQResult.Text = GetXQueryResult(txtOrderSQL.Text, _
                "SalesOrders", 830, True, True, False)
        Else
            txtOrdersXQResult.Text = "Please type an XQuery expression in the upper text box."
        End If
    End Sub

    ' Checks that both xml columns hold documents and offers to fill them
    Private Sub TestOrderXMLDocuments()
        Dim intXml1Rows As Integer
        Dim intXml2Rows As Integer
        Dim strSQL As String = Nothing
        My.Application.DoEvents()
        Try
            ' COUNT(OrderID) with IS NOT NULL counts rows that hold a document, and zero in either
            ' column triggers the prompt.
            strSQL = "SELECT COUNT(OrderID) " _
                    + "FROM Orders WHERE OrderXML1 IS NOT NULL"
            cnNwind.Open()
            cmNwind.CommandText = strSQL

            intXml1Rows = CInt(cmNwind.ExecuteScalar())
            strSQL = "SELECT COUNT(OrderID) " _
                & "FROM Orders WHERE OrderXML2 IS NOT NULL"
            cmNwind.CommandText = strSQL

            intXml2Rows = CInt(cmNwind.ExecuteScalar())
            cnNwind.Close()
            If intXml1Rows = 0 Or intXml2Rows = 0 Then
                Dim strQuestion As String = _
                    "The OrderXML1 and/or OrderXML2 columns aren't " _
                    & "populated with XML documents, which are " _
                    & "required for XQuery examples. " _
                    & ControlChars.NewLine _
                    & ControlChars.NewLine _
                    & "Click OK to populate the columns with the default settings. " _
                    & ControlChars.NewLine _
                    & ControlChars.NewLine _
                    & "Click Cancel to specify initial XML index " _
                    & "and XmlSchemaCollection settings, then fill both tables."
                strQuestion = strQuestion _
                    & "To prevent this message from appearing, set the " _
                    & "DropXmlOrdersOnStart application-level setting to False, " _
                    & "which retains the tables' content between sessions."
                If MsgBox(strQuestion, MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, _
                    "OrderXML Documents are Missing") = MsgBoxResult.Ok Then
                    ' Fill with the default settings
                    If intXml1Rows = 0 Then btnFillOrderXML1_Click(Nothing, Nothing)
                    ' The handlers are called directly with Nothing arguments, which they never
                    ' read. Each one fills only a column found empty.
                    If intXml2Rows = 0 Then btnFillOrderXML2_Click(Nothing, Nothing)
                    ' Both start values become the highest OrderID plus one after the fills.
                    intXML1Start = CInt(alOrderIDs.Item(alOrderIDs.Count - 1)) + 1
                    intXML2Start = intXML1Start
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _
            "TestOrderXMLDocuments Exception")
        Finally
            cnNwind.Close()
        End Try
    End Sub


    ' Executes the XQuery expression and returns the result documents under a root element
    Private Function GetXQueryResult(ByVal strXQL As String, _
        ByVal strRootName As String, _
        ByVal intMaxRows As Integer, _
        ByVal blnSqlXml As Boolean, _
        ByVal blnCloseConn As Boolean, _
        ByVal blnIsRandom As Boolean) As String
        ' Reads each result row's first column as SqlXml and copies it node by node under one
        ' strRootName element, giving a single document even when many rows return. If column 0 is
        ' not xml, GetSqlXml raises a cast error. The result then becomes that column's value as
        ' plain text and the row count is set to 1. Timing starts after ExecuteReader returns, and
        ' output over 1,000,000 characters is cut to that length.
        Dim xrd As XmlReader
        Dim xw As XmlWriter = Nothing
        ' Kept in a field so the last result stays available after the method returns.
        sbXML = New System.Text.StringBuilder
        intRows = 0
        lngBytes = 0
        dblTime = 0
        ClearTimingData()
        Dim xws As New XmlWriterSettings
        With xws
            .Encoding = Encoding.Unicode
            .Indent = True
            .IndentChars = "  "
            .OmitXmlDeclaration = False
            .ConformanceLevel = System.Xml.ConformanceLevel.Document
        End With


        ' Write the root element in code
        xw = XmlWriter.Create(sbXML, xws)
        objTimer = New Stopwatch

        pbFillColumn.Maximum = intMaxRows
        pbFillColumn.Value = 0

        My.Application.DoEvents()
        Try
            txtOrdersXQResult.Text = ""
            cmNwind.CommandText = strXQL
            cnNwind.Open()
            Dim reader As SqlDataReader = _
                cmNwind.ExecuteReader()
            With reader
                If .HasRows = True Then
                    objTimer.Start("")
                    xw.WriteStartElement(strRootName)
                    Try
                        Do While .Read()
                            Dim sxml As SqlXml = .GetSqlXml(0)
                            xrd = sxml.CreateReader()
                            xrd.MoveToContent()
                            xw.WriteNode(xrd, False)
                            If blnIsRandom = False Then
                                ' The progress bar moves at rows 0, 50, 100 and so on; random runs
                                ' skip the updates.
                                If intRows Mod 50 = 0 Then
                                    pbFillColumn.Value = intRows
                                    My.Application.DoEvents()
                                End If
                            End If
                            intRows += 1
                        Loop
                        xw.WriteEndElement()
                        xw.Flush()
                        xw.Close()
                    Catch ex As Exception
                        If ex.Message.Contains("Specified cast") Then
                            xw.Close()
                            sbXML.Length = 0
                            sbXML.Append(.GetValue(0).ToString)
                            intRows = 1
                        Else
                            Throw
                        End If
                    End Try
                Else
                    ' With no rows the timer is never started, and the message is the whole
                    ' result.
                    sbXML.Append("XQuery expression returned no rows. ")
                End If
            End With

            dblTime = objTimer.ElapsedTime()

            pbFillColumn.Value = pbFillColumn.Maximum

            objTimer.Done()
            lngBytes = sbXML.Length
            ' Times under a second get six decimals so very fast queries do not show as 0.000.
            If dblTime < 1 Then
                txtTime.Text = dblTime.ToString("0.000000")
            Else
                txtTime.Text = dblTime.ToString("0.000")
            End If
            If chkBytes.Checked Then
                Dim dblKBytes As Double = (lngBytes / 1000.0)
                If dblKBytes > 1.0 Then
                    txtRows.Text = dblKBytes.ToString("#0.0")
                Else
                    txtRows.Text = dblKBytes.ToString("0.000")
                End If
                txtRowsPerSec.Text = (dblKBytes / dblTime).ToString("#0.0")
            Else
                txtRows.Text = intRows.ToString("#,##0")
                txtRowsPerSec.Text = (intRows / dblTime).ToString("#,##0.00")
            End If
            If reader.IsClosed = False Then reader.Close()
            If blnCloseConn Then cnNwind.Close()
            ' Cuts the text to the first million characters before it is returned and displayed.
            If sbXML.Length > 1000000 Then sbXML.Length = 1000000
            Return sbXML.ToString
        Catch xe As Exception
            ' An error whose text is the null-reference message is reported as a NULL result from
            ' the query; any other error returns its own message.
            If xe.Message.Contains("Object reference not set") Then
                Return "XQuery expression returned NULL."
            Else
                Return xe.Message
            End If
        Finally
            cnNwind.Close()
        End Try
    End Function

#End Region

#End Region

End Class
