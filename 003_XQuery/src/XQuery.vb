' Drives a Windows Forms page that adds two xml columns, OrderXML1 and OrderXML2, to the Northwind
' Orders table. It fills them with one XML document per order, can bind each column to an XML
' schema collection and to XML indexes, and runs XQuery expressions against them while showing
' timing figures. One SqlConnection and one SqlCommand are shared by every method. Most methods
' open the connection, replace the command text and close it again, so a caller that needs the
' connection to stay open must say so (as DropXMLIndexes' blnIsOpen does) or reopen it afterwards.
' Checkbox handlers turn user choices into DDL, while the fill buttons rebuild column contents row
' by row from the OrderID list loaded at startup. blnBypassHandler lets code change checkbox
' states without their CheckedChanged handlers acting, and intRows, lngBytes and dblTime carry the
' latest run's figures to the timing text boxes.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Text
Imports System.Xml
Imports System.IO

Public Class XQuery

    ''' <summary>
    ''' Shared by every method; most open and close it around their own commands, so its state on
    ''' entry is part of each method's contract.
    ''' </summary>
    Private cnNwind As SqlConnection
    Private cmNwind As New SqlCommand

    ''' <summary>
    ''' Checked once at load; blnEnableIE records whether an executable exists at this path.
    ''' </summary>
    Private strIEFile As String = "\Program Files\Internet Explorer\Iexplore.exe"
    Private blnEnableIE As Boolean
    Private strNS As String
    Private blnTyped As Boolean
    Private strXmlColName As String
    Private intXmlCol As Integer

    ''' <summary>
    ''' alOrderIDs holds every OrderID from Orders in ascending order, loaded at startup. The fill
    ''' loops walk it, and its last item is taken as the highest ID.
    ''' </summary>
    Private alCustomerIDs As New ArrayList
    Private alOrderIDs As New ArrayList
    Private blnXML1Exists As Boolean
    Private blnXML2Exists As Boolean

    ''' <summary>
    ''' Character count for the latest run, shown as KChars when chkBytes is checked. The OrderXML1
    ''' fill estimates it, the OrderXML2 fill sums document lengths, and GetXQueryResult takes the
    ''' result length.
    ''' </summary>
    Private lngBytes As Long
    ''' <summary>
    ''' intRows is the row count of the latest run and dblTime its elapsed value from objTimer; both
    ''' are divided to give the per-second figures.
    ''' </summary>
    Private intRows As Integer
    Private dblTime As Double
    ''' <summary>
    ''' While True, CheckedChanged handlers return without acting, so code can set checkbox states
    ''' without creating or dropping collections or indexes.
    ''' </summary>
    Private blnBypassHandler As Boolean
    Private blnHasLoaded As Boolean
    Private objTimer As Stopwatch
    Private sbXML As StringBuilder
    Private blnIsOrderXML1 As Boolean
    Private blnIsOrderXML2 As Boolean
    ''' <summary>
    ''' One more than the highest OrderID, recorded after each fill as the starting ID for rows
    ''' added later.
    ''' </summary>
    Private intXML1Start As Integer
    Private intXML2Start As Integer
    ''' <summary>
    ''' Count of "Cannot create" failures in the current fill; reset by each Fill button and
    ''' reported together with strSizeError.
    ''' </summary>
    Private intSizeErrors As Integer
    ''' <summary>
    ''' Set True by the index handlers and back to False once GetXMLIndexStats has read the
    ''' statistics.
    ''' </summary>
    Private blnGetIndexStats As Boolean
    ''' <summary>
    ''' Every appended line starts with "--", so the text stays a T-SQL comment and the sample query
    ''' in the SQL box remains executable.
    ''' </summary>
    Private strClick As String = vbCrLf & vbCrLf & _
        "-- Edit the XQuery expression to return the specified data or documents" & vbCrLf & _
        "-- Click Execute XQuery Expression to display the result"
    ''' <summary>
    ''' Shown after the error count, e.g. "3 error(s) have occurred ...".
    ''' </summary>
    Private strSizeError As String = "error(s) have occurred during modifications of the " & _
        "table's xml column's content. These errors result in NULL xml column values. " & vbCrLf & _
        " To correct this problem you must restart the program, which (by default) runs " & _
        "'DBCC CLEANTABLE' on tables with xml columns. If you've set the CleanTablesOnStart " & _
        "user setting to False, change the setting to True before restarting the project."

#Region " Form Initialization, Fill xml Column Buttons and Generic Methods "
    ''' <summary>
    ''' Connects with the NorthwindConnection setting and can run DBCC CLEANTABLE. Depending on
    ''' DropOrdersXMLOnStart, it either tears down both xml columns with their indexes and schema
    ''' collections, or reads the existing schema and index state into the checkboxes. It then loads
    ''' every OrderID and re-adds empty untyped columns when they were dropped. blnHasLoaded is set
    ''' in Finally, so it becomes True even after a failed load.
    ''' </summary>
    Private Sub XQuery_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles MyBase.Load

        Dim strCon As String = Nothing
        Dim strSql As String
        Try

            ' check for presence of Internet Explorer
            If File.Exists(strIEFile) Then
                blnEnableIE = True
            End If

            ' set connection to resource file connection string
            strCon = My.Settings.NorthwindConnection
            cnNwind = New SqlConnection(strCon)
            cmNwind.Connection = cnNwind
            cmNwind.CommandType = CommandType.Text
            ' The connection stays open through the setup steps below; DropXMLIndexes is called
            ' with blnIsOpen True so it doesn't close it mid-loop.
            cnNwind.Open()

            Dim blnDropXmlCols As Boolean = _
                My.Settings.DropOrdersXMLOnStart

            ' clean up tables using DBCC
            If My.Settings.CleanTablesOnStart Then
                ' CLEANTABLE reclaims space left by dropped variable-length columns, such as xml
                ' columns removed in an earlier session.
                strSql = "DBCC CLEANTABLE ('Northwind', 'Orders'); "
                cmNwind.CommandText = strSql
                cmNwind.ExecuteNonQuery()
            End If

            If blnDropXmlCols Then
                Dim strResult As String = Nothing
                Dim strColName As String = Nothing
                Dim strTableName As String = Nothing

                ' Reset to the short timeout that CreateOrderXMLIndexes also restores after its
                ' own long-running batch.
                cmNwind.CommandTimeout = 30

                ' Drop or remove xml columns and schema collections 
                ' Cycle through the 2 xml columns
                For i As Integer = 0 To 1
                    ' set the table and xmlcolumn names and select the schema collection name
                    Select Case i
                        ' Both passes target Orders; only the column changes, OrderXML1 on pass 0
                        ' and OrderXML2 on pass 1.
                        Case 0
                            strTableName = "Orders"
                            strColName = "OrderXML1"
                        Case 1
                            strTableName = "Orders"
                            strColName = "OrderXML2"
                    End Select

                    ' drop the XML indexes for the table and column 
                    DropXMLIndexes(strTableName, strColName, True)

                    ' drop the xml column to remove any remaining indexes
                    strSql = "ALTER TABLE " & strTableName & " DROP COLUMN " & _
                        strColName & "; "
                    ' Each statement runs in its own Try, so a column or collection that is
                    ' already gone only adds its message to strResult and the remaining drops
                    ' still run.
                    cmNwind.CommandText = strSql
                    strResult &= strSql & vbCr & vbLf
                    Try
                        cmNwind.ExecuteNonQuery()
                    Catch ex As Exception
                        strResult &= ex.Message & vbCr & vbLf
                    End Try

                    ' drop the XmlSchemaCollection
                    strSql = "DROP XML SCHEMA COLLECTION " & strColName & "SchemaColl; "
                    ' The collection is dropped after its column because SQL Server won't drop a
                    ' schema collection that still types an xml column.
                    cmNwind.CommandText = strSql
                    strResult &= strSql & vbCr & vbLf
                    Try
                        cmNwind.ExecuteNonQuery()
                    Catch ex As Exception
                        strResult &= ex.Message & vbCr & vbLf
                    End Try
                Next
            Else

                ' Reopens the connection if needed, because TestSchemaCollections and
                ' GetTableXmlIndexes use it as they find it and never open it themselves.
                If cnNwind.State <> ConnectionState.Open Then cnNwind.Open()
                ' "Order" makes TestSchemaCollections look for OrderXML1SchemaColl and
                ' OrderXML2SchemaColl, each filtered to the schema whose target namespace ends in
                ' Order.
                TestSchemaCollections("Order")
                chkOrderXML1Index.Enabled = True
                chkOrderXML2Index.Enabled = True
                GetTableXmlIndexes("Orders")
            End If

            ' populate the orderdID arraylist for later fills and test use
            strSql = "SELECT OrderID FROM Orders ORDER BY OrderID"
            cmNwind.CommandText = strSql
            ' The SELECT names only OrderID, so it works whether or not the xml columns exist. The
            ' ORDER BY gives the ascending list that later code relies on when it takes the last
            ' item as the highest ID.
            Dim dr As SqlDataReader = cmNwind.ExecuteReader
            If dr.HasRows Then
                Do While dr.Read
                    alOrderIDs.Add(dr.GetValue(0))
                Loop
            End If
            dr.Close()
            dr = Nothing
            ' Must be closed here because AddOrderXmlColumns calls Open unconditionally, and
            ' opening an already open SqlConnection throws.
            cnNwind.Close()

            ' Re-adds both columns, untyped and empty, only when the drop branch ran above.
            If My.Settings.DropOrdersXMLOnStart Then AddOrderXmlColumns()

            txtOrderSQL.Text = "-- Click Fill OrderXML1 and Fill OrderXML2 to populate " & _
                "the Orders table's xml columns." & vbCrLf & vbCrLf & _
                "-- Mark a Schema check box to add an XmlSchemaCollection for XML document " & _
                "validation." & vbCrLf & vbCrLf & _
                "-- Mark an Index check box to add a primary XML index and, optionally, one " & _
                "or more secondary XML indexes to the xml column." & vbCrLf & vbCrLf & _
                "-- Select a sample query or Clear to enable the Execute XQuery Expression button."

        Catch ex As SqlException
            ' The Return still lets Finally close the connection, clear the wait cursor and set
            ' blnHasLoaded.
            Application.UseWaitCursor = False
            If ex.Message.Contains("Cannot open database") Then
                Dim strError As String = "The '" & strCon & "' connection string can't " & _
                    "open the 'Northwind' database. Open app.config and change the " & _
                    "'connectionString' attribute value to point to your SQL Server 2005 " & _
                    "or SQL Express instance with the required database."
                MsgBox(strError, MsgBoxStyle.Exclamation, "Failed to Open the Northwind " & _
                    "Database")
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Exception During Load Event")
            End If
            Return
        Catch ex As Exception
            Application.UseWaitCursor = False
            MsgBox(ex.Message)
        Finally
            If cnNwind IsNot Nothing Then
                cnNwind.Close()
            End If
            blnHasLoaded = True
            Application.UseWaitCursor = False
        End Try

    End Sub

    ''' <summary>
    ''' Drops the three secondary XML indexes and then the primary XML index for a column, resetting
    ''' the secondary checkboxes unless its Index box is checked. It returns the statements, each
    ''' tagged (Dropped) or (Missing). With blnIsOpen True the connection is left open for the caller.
    ''' </summary>
    Private Function DropXMLIndexes(ByVal strTableName As String, _
        ByVal strColName As String, ByVal blnIsOpen As Boolean) As String

        Dim strSql As String = Nothing
        Dim strResult As String = Nothing
        Dim strOut As String = Nothing

        ' Opens only if needed, so callers may pass either an open or a closed connection.
        If cnNwind.State <> ConnectionState.Open Then cnNwind.Open()

        ' adjust column name for the salesorders table
        If strTableName = "SalesOrders" Then
            ' Example: ("SalesOrders", "OrderXML1") produces statements such as "DROP INDEX
            ' sidx_prop_SalesOrderXML1 ON SalesOrders; ".
            strColName = Replace(strColName, "Order", "SalesOrder")
        End If

        ' drop the XML indexes for the column
        ' Displays (Dropped) or (Missing) to show the result
        For i As Integer = 0 To 3
            ' Drop any secondary xml indexes first
            Select Case i

                ' i runs from 0 to 3 in the order prop, value, path, then the primary pidx_ index.
                ' Each of the four statements reports its own index.
                Case 0
                    strSql = "DROP INDEX sidx_prop_" & strColName & " ON " & strTableName & _
                       "; "
                Case 1
                    strSql = "DROP INDEX sidx_value_" & strColName & " ON " & strTableName & _
                       "; "
                Case 2
                    strSql = "DROP INDEX sidx_path_" & strColName & " ON " & strTableName & _
                        "; "
                Case 3
                    strSql = "DROP INDEX pidx_" & strColName & " ON " & strTableName & "; "
                Case 4
                    strColName = Replace(strColName, "Order", "SalesOrder")
                    strSql = "DROP INDEX pidx_" & strColName & " ON " & strTableName & _
                       "; "
            End Select

            ' Any failure, including an index that doesn't exist, is tagged (Missing), and the
            ' loop moves on to the next index.
            cmNwind.CommandText = strSql
            Try
                cmNwind.ExecuteNonQuery()
                strSql &= " (Dropped)"
            Catch ex As Exception
                strSql &= " (Missing)"
            End Try
            strResult &= strSql & vbCr & vbLf
            ' Reset the index checkboxes
            If strTableName.Contains("Orders") Then
                ' Set the Orders table index checkboxes to false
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
        Next

        ' With blnIsOpen False the connection is closed here, even if it was open on entry.
        If blnIsOpen = False Then cnNwind.Close()

        ' The first line is a T-SQL comment so the returned text can sit in the SQL box, e.g. "--
        ' Click Fill OrderXML1 to repopulate the column" followed by the four tagged statements.
        strOut = "-- Click Fill " & strColName & " to repopulate the column" & _
            vbCr & vbLf & strResult

        Return strOut

    End Function

    ''' <summary>
    ''' For i = 1 and 2, asks xml_schema_namespace for strColName &amp; "XML1SchemaColl" or
    ''' "XML2SchemaColl", filtered to the schema whose target namespace ends in strColName. The
    ''' matching Schema box is checked when a reader comes back and unchecked on any error, which is
    ''' what a missing collection produces. The connection must already be open.
    ''' </summary>
    Private Sub TestSchemaCollections(ByVal strColName As String)
        ' tests for existence of the two schema collections for the xml columns
        Dim strSql As String
        Try
            For i As Integer = 1 To 2
                strSql = "SELECT xml_schema_namespace(N'dbo',N'" & strColName & "XML1SchemaColl')"

                ' add name space for the appropriate xml column
                ' successful query outputs an xml schema
                strSql &= ".query('/xs:schema[@targetNamespace=" & _
                    """http://www.northwind.com/schemas/" & _
                    strColName & """]')"

                ' Replace changes every "XML1" in the statement, which here occurs only in the
                ' collection name, so OrderXML1SchemaColl becomes OrderXML2SchemaColl.
                If i = 2 Then strSql = Replace(strSql, "XML1", "XML2")

                cmNwind.CommandText = strSql
                ' Setting a Schema box raises its handler, which would create or drop a
                ' collection; the flag makes the handler return instead. If Checked doesn't
                ' actually change, no event fires, so Finally clears the flag either way.
                blnBypassHandler = True

                Dim drSchema As XmlReader = Nothing
                Try
                    drSchema = cmNwind.ExecuteXmlReader
                    If drSchema Is Nothing Then
                        ' OrderXML column
                        If i = 2 Then
                            chkOrderXML2Schema.Checked = False
                        Else
                            chkOrderXML1Schema.Checked = False
                        End If
                    Else
                        If i = 2 Then
                            chkOrderXML2Schema.Checked = True
                        Else
                            chkOrderXML1Schema.Checked = True
                        End If
                    End If
                    drSchema.Close()
                Catch ex As Exception
                    If i = 2 Then
                        chkOrderXML2Schema.Checked = False
                    Else
                        chkOrderXML1Schema.Checked = False
                    End If
                Finally
                    blnBypassHandler = False
                    If drSchema IsNot Nothing Then drSchema.Close()
                End Try
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "TestSchemaCollections Exception")
        End Try

    End Sub
    ''' <summary>
    ''' Reads the name of every XML index in the database, not only those on strTableName, into a
    ''' list such as "pidx_OrderXML1, sidx_path_OrderXML1, " and passes it to SetIndexCheckBoxes.
    ''' When there are no XML indexes, or the query fails, the checkboxes keep their current states.
    ''' Uses the connection as found.
    ''' </summary>
    Private Sub GetTableXmlIndexes(ByVal strTableName As String)
        Dim strSql As String = "SELECT name FROM sys.indexes WHERE type_desc = 'XML'; "
        Dim dr As SqlDataReader = Nothing
        Dim strIndexes As String = Nothing

        cmNwind.CommandText = strSql

        Try
            dr = cmNwind.ExecuteReader
            If dr.HasRows Then
                Do While dr.Read
                    strIndexes &= dr.GetString(0) & ", "
                Loop
                ' The reader is closed before the checkboxes change; Finally closes it only when
                ' this line was not reached.
                dr.Close()
                SetIndexCheckBoxes(strTableName, strIndexes)
            End If
        Catch ex As Exception
        Finally
            If dr IsNot Nothing AndAlso dr.IsClosed = False Then dr.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Maps the table name to a column prefix (Orders → Order) and checks each of the eight
    ''' OrderXML index boxes when the list contains the matching index name. For example,
    ''' "sidx_value_OrderXML2" in the list checks chkOrderXML2IndexValue. Matching is by substring,
    ''' and only the OrderXML boxes are set, whatever the table.
    ''' </summary>
    Private Sub SetIndexCheckBoxes(ByVal strTableName As String, ByVal strIndexes As String)
        Dim strColName As String = Nothing
        ' set checkbox enabled properties based on xml column existence

        If strTableName = "SalesOrders" Then
            strColName = "SalesOrder"
        ElseIf strTableName = "Orders" Then
            strColName = "Order"
        ElseIf strTableName = "Customers" Then
            strColName = "Customer"
        End If

        ' The index handlers return while the flag is set, so these assignments create or drop
        ' nothing; the flag is cleared again at the end.
        blnBypassHandler = True

        ' set indexing checkboxes
        ' set xml primary index checkbox
        If strIndexes.Contains("pidx_" & strColName & "XML1") Then
            chkOrderXML1Index.Checked = True
        Else
            chkOrderXML1Index.Checked = False
        End If
        ' set xml secondary path index checkbox
        If strIndexes.Contains("sidx_path_" & strColName & "XML1") Then
            chkOrderXML1IndexPath.Checked = True
        Else
            chkOrderXML1IndexPath.Checked = False
        End If
        ' set xml secondary value index checkbox
        If strIndexes.Contains("sidx_value_" & strColName & "XML1") Then
            chkOrderXML1IndexValue.Checked = True
        Else
            chkOrderXML1IndexValue.Checked = False
        End If
        ' set xml secondary property index checkbox
        If strIndexes.Contains("sidx_prop_" & strColName & "XML1") Then
            chkOrderXML1IndexProp.Checked = True
        Else
            chkOrderXML1IndexProp.Checked = False
        End If

        ' set xml primary index checkbox
        If strIndexes.Contains("pidx_" & strColName & "XML2") Then
            chkOrderXML2Index.Checked = True
        Else
            chkOrderXML2Index.Checked = False
        End If
        ' set xml secondary path index checkbox
        If strIndexes.Contains("sidx_path_" & strColName & "XML2") Then
            chkOrderXML2IndexPath.Checked = True
        Else
            chkOrderXML2IndexPath.Checked = False
        End If
        ' set xml secondary value index checkbox
        If strIndexes.Contains("sidx_value_" & strColName & "XML2") Then
            chkOrderXML2IndexValue.Checked = True
        Else
            chkOrderXML2IndexValue.Checked = False
        End If
        ' set xml secondary property index checkbox
        If strIndexes.Contains("sidx_prop_" & strColName & "XML2") Then
            chkOrderXML2IndexProp.Checked = True
        Else
            chkOrderXML2IndexProp.Checked = False
        End If

        blnBypassHandler = False

    End Sub
    ''' <summary>
    ''' Adds OrderXML1 and OrderXML2 as nullable untyped xml columns and, on success, enables all
    ''' the Orders controls. It opens the connection itself, so the connection must be closed on
    ''' entry. If a column already exists the ALTER fails and the message is shown, with a hint
    ''' instead when the message contains "failed".
    ''' </summary>
    Private Sub AddOrderXmlColumns()
        Try
            txtOrderSQL.Text = ""
            blnBypassHandler = True

            ' A schema handler that sees the flag clears it on its way out, so the flag covers
            ' only the first such event. Assignments that don't change a box raise no event at
            ' all.
            chkOrderXML1Schema.Checked = False
            chkOrderXML1Index.Checked = False
            chkOrderXML2Schema.Checked = False
            chkOrderXML2Index.Checked = False

            ' add the two xml columns
            Dim strSql As String = "ALTER TABLE Orders " & _
                "ADD OrderXML1 xml NULL, OrderXML2 xml NULL; "

            cmNwind.CommandText = strSql
            cnNwind.Open()
            Dim intResult As Integer = cmNwind.ExecuteNonQuery
            ' ExecuteNonQuery returns -1 for DDL such as ALTER TABLE, so -1 marks a batch that ran
            ' without reporting affected rows.
            If intResult = -1 Then
                txtOrdersXQResult.Text = ""
                OrdersControlState(True)
            End If
            cnNwind.Close()
        Catch ex As Exception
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
    ''' Turns a column back into an empty untyped one. It drops the column's XML indexes, then drops
    ''' the column, drops the collection strColName &amp; "SchemaColl" and re-adds the column as
    ''' plain xml. Each of the three statements runs separately, so a missing column or collection
    ''' only adds its error to the returned text. The column's documents are lost.
    ''' </summary>
    Private Function DropXmlSchemaCollection(ByVal strTableName As String, _
        ByVal strColName As String) As String

        Try
            txtOrdersXQResult.Text = ""

            ' Drop the xml indexes defined on the column
            DropXMLIndexes(strTableName, strColName, False)

            Dim strResult As String = Nothing
            Dim strDropColSQL As String = "ALTER TABLE " & strTableName & " DROP COLUMN " & _
                    strColName & "; "

            ' drop the related XmlSchemaCollection
            Dim strDropCollSQL As String = "DROP XML SCHEMA COLLECTION " & strColName & _
                    "SchemaColl; "

            ' add an untyped xml column to the table
            Dim strAlterSQL As String = "ALTER TABLE " & strTableName & " ADD " & _
                strColName & " xml NULL;"

            cnNwind.Open()
            ' Order matters: the column goes before the collection that types it, and the new
            ' untyped column is added last.
            For i As Integer = 1 To 3
                If i = 1 Then
                    cmNwind.CommandText = strDropColSQL
                    strResult &= strDropColSQL
                ElseIf i = 2 Then
                    cmNwind.CommandText = strDropCollSQL
                    strResult &= strDropCollSQL
                ElseIf i = 3 Then
                    cmNwind.CommandText = strAlterSQL
                    strResult &= strAlterSQL
                End If

                strResult &= vbCr & vbLf

                Try
                    cmNwind.ExecuteNonQuery()
                Catch ex As Exception
                    strResult &= ex.Message & vbCr & vbLf
                End Try
            Next
            cnNwind.Close()
            Return "-- Click Fill " & strColName & " to repopulate the column" & _
                vbCr & vbLf & strResult
        Catch ex As Exception
            Return ex.Message
        Finally
            cnNwind.Close()
        End Try

    End Function
    ''' <summary>
    ''' Enables or disables both Fill buttons and all ten Schema and Index checkboxes together;
    ''' changing Enabled raises no CheckedChanged events.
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
    ''' <summary>
    ''' Switches the timing boxes between row counts and thousands of characters for the last run.
    ''' Example: lngBytes 2,500 with dblTime 0.5 shows 2.5 KChars and 5.0 KC/Sec, while lngBytes 800
    ''' shows 0.800, since values of 1 or less get three decimals. Nothing is recomputed while
    ''' txtTime is empty, the state ClearTimingData leaves.
    ''' </summary>
    Private Sub chkBytes_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkBytes.CheckedChanged

        Dim dblKbytes As Double
        If chkBytes.Checked Then
            lblRows.Text = "KChars:"
            lblRowsPerSec.Text = "KC/Sec:"
            If txtTime.Text.Length > 0 Then
                dblKbytes = lngBytes / 1000
                If dblKbytes > 1 Then txtRows.Text = dblKbytes.ToString("#0.0") _
                    Else txtRows.Text = dblKbytes.ToString("0.000")

                txtRowsPerSec.Text = (dblKbytes / dblTime).ToString("#0.0")
            End If
        Else
            lblRows.Text = "Rows:"
            lblRowsPerSec.Text = "Rows/Sec:"
            If txtTime.Text.Length > 0 Then
                txtRows.Text = intRows.ToString
                txtRowsPerSec.Text = (intRows / dblTime).ToString("#0.0")
            End If
        End If
    End Sub

#End Region

#Region " Orders Methods "
    ''' <summary>
    ''' Fills OrderXML1 with one FOR XML document per order. It builds a parameterized two-statement
    ''' batch and hands it to UpdateOrdersXML1, which runs the batch once for each OrderID. The
    ''' batch text is shown in the SQL box before the run, and controls are disabled until it
    ''' finishes.
    ''' </summary>
    Private Sub btnFillOrderXML1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFillOrderXML1.Click

        btnExecuteOrders.Enabled = False
        Cursor = Cursors.WaitCursor

        ' disable nav buttons
        OrdersControlState(False)

        ' clear textboxes
        txtOrderSQL.Text = ""
        txtOrdersXQResult.Text = ""

        ' set run and progressbar values 
        intRows = 0
        intSizeErrors = 0
        pbFillColumn.Value = 0
        ' Each order adds one to intRows, so the bar reaches its maximum when every order has been
        ' updated.
        pbFillColumn.Maximum = alOrderIDs.Count

        ClearTimingData()

        My.Application.DoEvents()

        lngBytes = 0

        Dim strSql As String = Nothing
        objTimer = New Stopwatch
        blnIsOrderXML1 = False
        strSql = "DECLARE @OrderXML xml; SET @OrderXML = (SELECT OrderID, CustomerID, EmployeeID, "

        ' Both flags are local constants, so the first branch is the one used: local time with a
        ' fixed -08:00 offset appended. The other branches either shift the value to UTC or label
        ' it UTC with Z.
        Dim blnUpdateAsIs As Boolean = True
        Dim blnUpdateToZ As Boolean = False
        ' Select the date format for the xml documents
        If blnUpdateAsIs Then
            ' CONVERT style 126 gives ISO 8601 text, and omits milliseconds when they are zero, so
            ' an OrderDate of midnight on 1996-07-04 becomes "1996-07-04T00:00:00-08:00".
            strSql &= "CONVERT(nvarchar(30), OrderDate, 126) + N'-08:00' AS OrderDate, " & _
                "CONVERT(nvarchar(30), RequiredDate, 126) + N'-08:00' AS RequiredDate, " & _
                "CONVERT(nvarchar(30), ShippedDate, 126) + N'-08:00' AS ShippedDate, "
        ElseIf blnUpdateToZ Then
            ' Adding 8 hours gives the same instant in UTC, e.g. 1996-07-04T00:00:00 becomes
            ' "1996-07-04T08:00:00Z".
            strSql &= "CONVERT(nvarchar(30), DATEADD(hour, 8, OrderDate), 126) + N'Z' AS OrderDate, " & _
                "CONVERT(nvarchar(30), DATEADD(hour, 8, RequiredDate), 126) + N'Z' AS RequiredDate, " & _
                "CONVERT(nvarchar(30), DATEADD(hour, 8, ShippedDate), 126) + N'Z' AS ShippedDate, "
        Else
            strSql &= "CONVERT(nvarchar(30), OrderDate, 126) + N'Z' AS OrderDate, " & _
                "CONVERT(nvarchar(30), RequiredDate, 126) + N'Z' AS RequiredDate, " & _
                "CONVERT(nvarchar(30), ShippedDate, 126) + N'Z' AS ShippedDate, "
        End If

        ' FOR XML AUTO with the [Order] alias names each row's element Order. ELEMENTS turns
        ' columns into child elements and leaves out NULL columns such as a missing ShipRegion,
        ' and TYPE returns xml so the result can be assigned to @OrderXML. The UPDATE then stores
        ' it in the row with the same @OrderID.
        strSql &= "ShipVia, Freight, " & _
        "ShipName, ShipAddress, ShipCity, ShipRegion, ShipPostalCode, ShipCountry FROM " & _
        "Orders AS [Order] WHERE OrderID = @OrderID FOR XML AUTO, ELEMENTS, TYPE); " & vbCr & vbLf

        strSql &= "UPDATE Orders SET OrderXML1 = @OrderXML WHERE OrderID = @OrderID; "
        txtOrderSQL.Text = strSql
        My.Application.DoEvents()

        intRows = UpdateOrdersXML1(strSql, "OrderXML1")

        ' restore cursor
        Cursor = Cursors.Default

        ' enable nav buttons
        OrdersControlState(True)
        chkOrderXML1Index.Enabled = True
        btnFillOrderXML1.Focus()

    End Sub
    Public Function UpdateOrdersXML1(ByVal strSQL As String, _
        ByVal strColName As String) As Integer

        btnExecuteOrders.Enabled = False
        intRows = 0
        blnIsOrderXML1 = True
        blnIsOrderXML2 = False
        objTimer = New Stopwatch

        With cmNwind
            .Parameters.Clear()
            ' AddWithValue with the first ID fixes the parameter's type from a real value; the
            ' loop only changes Value. alOrderIDs must be non-empty.
            .Parameters.AddWithValue("@OrderID", alOrderIDs.Item(0))
            .CommandText = strSQL
            cnNwind.Open()
            objTimer.Start("")
            For i As Integer = 0 To alOrderIDs.Count - 1
                Dim intOrderID As Integer = CInt(alOrderIDs.Item(i))
                .Parameters.Item(0).Value = intOrderID
                Try
                    ' The UPDATE reports 1 for an existing order, so intRows tracks both progress
                    ' and rows written. The UI refreshes at every tenth row: 10, 20, 30 and so on.
                    intRows += cmNwind.ExecuteNonQuery
                    pbFillColumn.Value = intRows
                    If intRows Mod 10 = 0 Then
                        txtRows.Text = intRows.ToString
                        My.Application.DoEvents()
                    End If
                Catch ex As Exception
                    txtOrdersXQResult.Text &= ex.Message & vbCr & vbLf
                    ' Row-size failures are counted and the loop continues; a schema validation
                    ' failure stops the loop at the first failing order.
                    If ex.Message.Contains("Cannot create") Then
                        intSizeErrors += 1
                        txtOrdersXQResult.Text &= "OrderID: " & intOrderID.ToString
                    ElseIf ex.Message.Contains("XML Validation") Then
                        txtOrdersXQResult.Text &= ex.Message & vbCr & vbLf
                        Exit For
                    End If
                    Application.DoEvents()
                End Try
            Next

            dblTime = objTimer.ElapsedTime
            objTimer.Done()
            txtTime.Text = dblTime.ToString("0.000")

            .Parameters.Clear()
            cnNwind.Close()
            If intSizeErrors > 0 Then
                Dim strError As String = intSizeErrors.ToString & " " & strSizeError
                MsgBox(strError, MsgBoxStyle.Critical, "Row Size Errors During Fill")
            End If

            ' Because the list is ascending, this is one more than the highest OrderID; a highest
            ' ID of 11077 gives 11078.
            intXML1Start = CInt(alOrderIDs.Item(alOrderIDs.Count - 1)) + 1

            txtOrdersXQResult.Text &= SaveAndDisplayData2( _
                "Orders", strColName, 0)
            ' The character figure is an estimate: the displayed text length (the last document
            ' plus any error messages) times the row count. For example, 1,200 characters × 830
            ' rows = 996,000, shown as 996.0 under the ~KB/Sec label.
            lngBytes = txtOrdersXQResult.Text.Length * intRows
            If chkBytes.Checked Then
                lblRowsPerSec.Text = "~KB/Sec:"
                Dim dblKbytes As Double = lngBytes / 1000
                txtRows.Text = dblKbytes.ToString("#,##0.0")
                txtRowsPerSec.Text = (dblKbytes / dblTime).ToString("#0.0")
            Else
                txtRows.Text = intRows.ToString
                txtRowsPerSec.Text = (intRows / dblTime).ToString("#0.0")
            End If
        End With
        Return intRows

    End Function

    ''' <summary>
    ''' Fills OrderXML2 with a namespace-qualified SalesOrder document per order. For each OrderID
    ''' it calls CreateOrderXML2Doc, which runs its own queries on the shared command, then embeds
    ''' the returned text as an N'...' literal in an UPDATE and executes it. Only the first row's
    ''' SQL is shown, and lngBytes is summed inside CreateOrderXML2Doc. Failures are listed per
    ''' order and the loop continues.
    ''' </summary>
    Private Sub btnFillOrderXML2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFillOrderXML2.Click

        Dim intOrderID As Integer
        btnExecuteOrders.Enabled = False
        Cursor = Cursors.WaitCursor

        ' disable nav buttons
        OrdersControlState(False)

        ' clear textboxes
        txtOrderSQL.Text = ""
        txtOrdersXQResult.Text = ""

        objTimer = New Stopwatch()
        blnIsOrderXML2 = True
        intRows = 0
        intSizeErrors = 0
        ' initialize progressbar
        pbFillColumn.Value = 0
        pbFillColumn.Maximum = alOrderIDs.Count

        ClearTimingData()

        My.Application.DoEvents()

        lngBytes = 0

        ' Add an input parameter for the order id to use in the where clause
        ' of the update query, which updates a row to a fully populated doc
        cmNwind.Parameters.Add("@OrderID", SqlDbType.Int)
        cmNwind.Parameters(0).Direction = ParameterDirection.Input

        ' open connection
        cnNwind.Open()
        Dim intCount As Integer = alOrderIDs.Count
        objTimer.Start("")

        For i As Integer = 0 To intCount - 1
            intOrderID = CInt(alOrderIDs.Item(i))
            Dim strSql As String
            Try
                ' Update the order row to a fully populated XML document
                strSql = "UPDATE Orders "
                ' Apostrophes in the document arrive already doubled, as a T-SQL string literal
                ' requires, so "O'Brien" is sent as "O''Brien".
                strSql &= "SET OrderXML2 = " & "N'" & CreateOrderXML2Doc(intOrderID) & "'" & _
                    " WHERE OrderID = @OrderID; "
                cmNwind.CommandText = strSql
                intRows += cmNwind.ExecuteNonQuery
                pbFillColumn.Value = intRows

                ' Display the SQL for the first updated row
                If i = 0 Then
                    txtOrderSQL.Text = strSql
                    My.Application.DoEvents()
                End If

                If intRows Mod 10 = 0 Then
                    txtRows.Text = intRows.ToString
                    My.Application.DoEvents()
                End If
            Catch ex As Exception
                ' Display the OrderID if its related to XML target size
                If ex.Message.Contains("Cannot create") Then
                    txtOrdersXQResult.Text &= "OrderID: " & intOrderID.ToString
                    intSizeErrors += 1
                End If
                txtOrdersXQResult.Text &= ex.Message & vbCr & vbLf
                My.Application.DoEvents()
            End Try
        Next
        dblTime = objTimer.ElapsedTime()
        objTimer.Done()
        ' Cleared so that later commands on the shared object don't carry a leftover @OrderID.
        cmNwind.Parameters.Clear()
        txtTime.Text = dblTime.ToString("0.000")
        cnNwind.Close()
        If intSizeErrors > 0 Then
            Dim strError As String = intSizeErrors.ToString & " " & strSizeError
            MsgBox(strError, MsgBoxStyle.Critical, "Row Size Errors During Fill")
        End If

        ' Set the starting xml column ID for subsequent insert and update rows
        intXML2Start = CInt(alOrderIDs.Item(alOrderIDs.Count - 1)) + 1

        ' intOrderID holds the last ID the loop reached, so that order's stored document is shown.
        ' Assigning rather than appending replaces the error list built during the run.
        txtOrdersXQResult.Text = SaveAndDisplayData2( _
            "Orders", "OrderXML2", intOrderID)
        If chkBytes.Checked Then
            lblRowsPerSec.Text = "KB/Sec:"
            Dim dblKbytes As Double = lngBytes / 1000
            txtRows.Text = dblKbytes.ToString("#,##0.0")
            txtRowsPerSec.Text = (dblKbytes / dblTime).ToString("#0.0")
        Else
            txtRows.Text = intRows.ToString
            txtRowsPerSec.Text = (intRows / dblTime).ToString("#0.0")
        End If

        ' restore cursor
        Cursor = Cursors.Default
        ' enable nav buttons
        OrdersControlState(True)
        chkOrderXML2Index.Enabled = True
        btnFillOrderXML2.Focus()

    End Sub
    Private Function CreateOrderXML2Doc(ByVal intOrderID As Integer) As String
        Dim dr As SqlDataReader
        Dim intItemNumber As Integer
        Dim intItemsOrdered As Integer
        Dim decFreight, decSubTotal As Decimal
        Dim strName, strEmail, strPO, strPhone As String
        Dim strSQL As String = Nothing

        ' Build complete order SQL
        strSQL = "SELECT o.OrderID, o.CustomerID, c.CompanyName, c.ContactName, " & _
                "c.ContactTitle, c.Address, c.City, c.Region, c.PostalCode, c.Country, c.Phone, " & _
                "o.EmployeeID, e.FirstName, e.LastName, e.Title, e.Extension, " & _
                "o.OrderDate, o.RequiredDate, o.ShippedDate, o.ShipVia, s.CompanyName, " & _
                "o.Freight, o.ShipName, o.ShipAddress, o.ShipCity, o.ShipRegion, " & _
                "o.ShipPostalCode, o.ShipCountry " & _
                "FROM Orders AS o, Customers AS c, Employees AS e, Shippers AS s " & _
                "WHERE o.OrderID = @OrderID " & _
                "AND c.CustomerID = o.CustomerID AND e.EmployeeID = o.EmployeeID AND " & _
                "s.ShipperID = o.ShipVia"

        ' An error here reaches the fill loop, which shows it and leaves the row as it was.
        With cmNwind
            .Parameters(0).Value = intOrderID
            .CommandText = strSQL
            dr = .ExecuteReader()
            dr.Read()
        End With

        ' Read has already run, so HasRows is checked after it. An order that the inner join
        ' drops, for example one with no matching shipper, also ends here.
        If dr.HasRows = False Then
            dr.Close()
            Return "Order is missing"
        End If

        ' Generating an XML file using an XmlWriter
        Dim sbXmlText As New StringBuilder()
        Dim writer As XmlWriter
        Dim settings As New XmlWriterSettings

        ' set the text properties for the output
        With settings
            ' XmlWriter writing to a StringBuilder produces UTF-16 text and declares utf-16
            ' whatever Encoding says, which suits the N'' literal the caller builds.
            .Encoding = System.Text.Encoding.Unicode
            .Indent = True
            .IndentChars = "  "
            .OmitXmlDeclaration = False
            .ConformanceLevel = ConformanceLevel.Document
        End With
        writer = XmlWriter.Create(sbXmlText, settings)

        ' Define the namespaces for the SalesOrder, BillTo, SalesContact, and ShipTo elements
        Dim strNSString As String = "http://www.northwind.com/schemas/"
        Dim salesOrderNS As String = strNSString & "SalesOrder"
        Dim billToNS As String = strNSString & "BillTo"
        Dim salesContactNS As String = strNSString & "SalesContact"
        Dim shipToNS As String = strNSString & "ShipTo"

        With writer
            ' The first element or attribute written with each prefix adds that prefix's xmlns
            ' declaration, so nwso is declared on the root and nwbt, nwsc and nwst on their
            ' section elements.
            .WriteStartElement("nwso", "SalesOrder", salesOrderNS)
            ' Reader indexes follow the SELECT list: 0 OrderID, 1 CustomerID, 11 EmployeeID, 16
            ' OrderDate, 19 ShipVia, 20 shipper name, 21 Freight.
            .WriteAttributeString("nwso", "OrderID", salesOrderNS, dr.GetInt32(0).ToString)
            ' ToUniversalTime treats the unspecified-kind DateTime read from SQL as local time, so
            ' the written instant depends on the machine's time zone; midnight local at UTC-8
            ' becomes T08:00:00Z.
            .WriteAttributeString("nwso", "OrderDate", salesOrderNS, dr.GetDateTime(16).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
            .WriteAttributeString("nwso", "CustomerID", salesOrderNS, dr.GetString(1))
            .WriteAttributeString("nwso", "EmployeeID", salesOrderNS, dr.GetInt32(11).ToString)
            ' PaymentID, CurrencyID and FobID are fixed at "1" for every order, matching the fixed
            ' Terms and Shipment text below.
            .WriteAttributeString("nwso", "PaymentID", salesOrderNS, "1")
            .WriteAttributeString("nwso", "CurrencyID", salesOrderNS, "1")
            .WriteAttributeString("nwso", "FobID", salesOrderNS, "1")
            .WriteAttributeString("nwso", "ShipperID", salesOrderNS, dr.GetInt32(19).ToString)

            .WriteElementString("nwso", "SalesOrderNumber", salesOrderNS, dr.GetInt32(0).ToString)
            .WriteElementString("nwso", "SalesOrderDate", salesOrderNS, dr.GetDateTime(16).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))

            .WriteStartElement("nwso", "Terms", salesOrderNS)
            .WriteElementString("nwso", "Payment", salesOrderNS, "Net 30 Days")
            .WriteElementString("nwso", "Currency", salesOrderNS, "US$")
            .WriteEndElement()

            .WriteStartElement("nwso", "Shipment", salesOrderNS)
            .WriteElementString("nwso", "FOB", salesOrderNS, "Redmond, WA")
            .WriteElementString("nwso", "Shipper", salesOrderNS, dr.GetString(20))
            .WriteElementString("nwso", "EstimatedFreight", salesOrderNS, dr.GetDecimal(21).ToString("#0.00"))
            .WriteEndElement()

            ' This is the BillTo element section
            .WriteStartElement("nwbt", "BillTo", billToNS)
            .WriteElementString("nwbt", "Name", billToNS, dr.GetString(2))
            .WriteElementString("nwbt", "Address", billToNS, dr.GetString(5))
            .WriteElementString("nwbt", "City", billToNS, dr.GetString(6))
            ' A NULL Region or PostalCode becomes an empty element rather than being left out, so
            ' every BillTo has the same children.
            If dr.IsDBNull(7) Then
                .WriteElementString("nwbt", "Region", billToNS, "")
            Else
                .WriteElementString("nwbt", "Region", billToNS, dr.GetString(7))
            End If
            If dr.IsDBNull(8) Then
                .WriteElementString("nwbt", "PostalCode", billToNS, "")
            Else
                .WriteElementString("nwbt", "PostalCode", billToNS, dr.GetString(8))
            End If
            .WriteElementString("nwbt", "Country", billToNS, dr.GetString(9))

            ' This is the Buyer element section
            .WriteStartElement("nwbt", "Buyer", billToNS)
            .WriteElementString("nwbt", "Name", billToNS, dr.GetString(3))
            .WriteElementString("nwbt", "Title", billToNS, dr.GetString(4))
            .WriteElementString("nwbt", "Phone", billToNS, dr.GetString(10))
            ' The buyer's address is built from the contact name with spaces turned into
            ' underscores, e.g. "Ann Smith" becomes "Ann_Smith" before the fixed domain.
            strEmail = dr.GetString(3)
            strEmail = Replace(strEmail, " ", "_") & "@mail.msn.com"
            .WriteElementString("nwbt", "EMail", billToNS, strEmail)
            ' Now.Ticks as a decimal string, minus its first 12 digits, gives a purchase-order
            ' number that varies from call to call.
            strPO = Now.Ticks.ToString.Substring(12)
            .WriteElementString("nwbt", "PurchaseOrder", billToNS, strPO)

            ' End of Buyer and BillTo elements
            .WriteEndElement()
            .WriteEndElement()

            ' This is the SalesContact element section, stores employee details
            .WriteStartElement("nwsc", "SalesContact", salesContactNS)
            ' Indexes 12 and 13 are the employee's first and last names. The address uses the
            ' first initial plus the last name, lower-cased, so "Jo Park" gives "jpark".
            strName = dr.GetString(12) & " " & dr.GetString(13)
            .WriteElementString("nwsc", "Name", salesContactNS, strName)
            .WriteElementString("nwsc", "Title", salesContactNS, dr.GetString(14))
            strPhone = "(555) 555-0100 X" & dr.GetString(15)
            .WriteElementString("nwsc", "Phone", salesContactNS, strPhone)
            strEmail = dr.GetString(12).Substring(0, 1).ToLower
            strEmail &= dr.GetString(13).ToLower & "@northwind.com"
            .WriteElementString("nwsc", "EMail", salesContactNS, strEmail)
            .WriteEndElement()

            .WriteStartElement("nwso", "OrderDates", salesOrderNS)
            .WriteElementString("nwso", "OrderDate", salesOrderNS, _
                dr.GetDateTime(16).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
            .WriteElementString("nwso", "RequiredDate", salesOrderNS, _
                dr.GetDateTime(17).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
            .WriteEndElement()

            ' This is the ShipTo element section
            .WriteStartElement("nwst", "ShipTo", shipToNS)
            .WriteElementString("nwst", "Name", shipToNS, dr.GetString(22))
            .WriteElementString("nwst", "Address", shipToNS, dr.GetString(23))
            .WriteElementString("nwst", "City", shipToNS, dr.GetString(24))
            If dr.IsDBNull(25) Then
                .WriteElementString("nwst", "Region", shipToNS, "")
            Else
                .WriteElementString("nwst", "Region", shipToNS, dr.GetString(25))
            End If
            If dr.IsDBNull(26) Then
                .WriteElementString("nwst", "PostalCode", shipToNS, "")
            Else
                .WriteElementString("nwst", "PostalCode", shipToNS, dr.GetString(26))
            End If
            .WriteElementString("nwst", "Country", shipToNS, dr.GetString(27))
            .WriteEndElement()

            ' Start the line item section
            .WriteStartElement("nwso", "LineItems", salesOrderNS)
        End With

        ' Freight is saved before the reader closes because the detail query below reuses the same
        ' command.
        decFreight = dr.GetDecimal(21)
        dr.Close()

        ' Add line items to the XML document
        strSQL = "SELECT d.ProductID, p.ProductName, p.QuantityPerUnit, d.Quantity, " & _
                "d.UnitPrice, d.Discount FROM [Order Details] AS d, Products AS p " & _
                "WHERE d.OrderID = " & intOrderID.ToString & _
                " AND p.ProductID = d.ProductID"

        cmNwind.CommandText = strSQL
        Dim drDetails As SqlDataReader = cmNwind.ExecuteReader()

        With drDetails
            If .HasRows Then
                Do While .Read()
                    Dim decDiscount As Decimal
                    Dim decLineItem As Decimal
                    ' Item numbers start at 1 and follow the order in which the detail rows
                    ' arrive.
                    intItemNumber += 1
                    writer.WriteStartElement("nwso", "LineItem", salesOrderNS)
                    writer.WriteAttributeString("nwso", "OrderID", salesOrderNS, intOrderID.ToString)
                    writer.WriteAttributeString("nwso", "ProductID", salesOrderNS, .GetInt32(0).ToString)
                    writer.WriteAttributeString("nwso", "ItemID", salesOrderNS, intItemNumber.ToString)
                    writer.WriteElementString("nwso", "ItemNumber", salesOrderNS, intItemNumber.ToString)

                    writer.WriteElementString("nwso", "Ordered", salesOrderNS, _
                        .GetInt16(3).ToString)
                    writer.WriteElementString("nwso", "SKU", salesOrderNS, .GetInt32(0).ToString)
                    writer.WriteElementString("nwso", "Product", salesOrderNS, .GetString(1))
                    writer.WriteElementString("nwso", "Package", salesOrderNS, .GetString(2))
                    writer.WriteElementString("nwso", "ListPrice", salesOrderNS, _
                        .GetDecimal(4).ToString("#0.00"))
                    ' Discount is a fraction (0.1 means 10%); GetValue with CDec reads it whatever
                    ' numeric type the reader reports.
                    decDiscount = CDec(.GetValue(5))
                    writer.WriteElementString("nwso", "Discount", salesOrderNS, _
                        (100 * CDec(.GetValue(5))).ToString("#0.0"))
                    ' Example: Quantity 12, UnitPrice 14.00 and Discount 0.1 give 12 × 14.00 × 0.9
                    ' = 151.20, written as Extended 151.20 with Discount 10.0.
                    decLineItem = .GetInt16(3) * .GetDecimal(4) * (1 - decDiscount)
                    writer.WriteElementString("nwso", "Extended", salesOrderNS, _
                        decLineItem.ToString("0.00"))
                    writer.WriteEndElement()
                    ' Running totals for the Summary: quantities add to ItemsOrdered and extended
                    ' amounts to the subtotal.
                    intItemsOrdered += .GetInt16(3)
                    decSubTotal = decSubTotal + decLineItem
                Loop
                .Close()
            Else
                .Close()
                ' An order with no detail rows returns an empty string, and the caller still runs
                ' its UPDATE with that text.
                Return ""
            End If
        End With

        ' Add the order summary section
        With writer
            ' Closes LineItems, then writes Summary and closes it and the SalesOrder root.
            ' Example: Subtotal 151.20 plus EstimatedFreight 32.38 gives Total 183.58.
            .WriteEndElement()
            .WriteStartElement("nwso", "Summary", salesOrderNS)
            .WriteElementString("nwso", "ItemsOrdered", salesOrderNS, intItemsOrdered.ToString)
            .WriteElementString("nwso", "Subtotal", salesOrderNS, decSubTotal.ToString("0.00"))
            .WriteElementString("nwso", "EstimatedFreight", salesOrderNS, decFreight.ToString("0.00"))
            Dim decTotal As Decimal = decSubTotal + decFreight
            .WriteElementString("nwso", "Total", salesOrderNS, decTotal.ToString("0.00"))
            .WriteEndElement()
            .WriteEndElement()
            .Flush()
            .Close()
        End With

        ' generate the xml text
        Dim strXML As String = sbXmlText.ToString
        ' Counted before escaping, so doubled apostrophes don't add to lngBytes.
        lngBytes += strXML.Length
        Return Replace(strXML, "'", "''")

    End Function

    ''' <summary>
    ''' Reads one xml value back from the table and returns it re-indented. A positive intOrderID
    ''' selects that order, while 0 with an Order column selects the highest OrderID in alOrderIDs.
    ''' Errors come back as "Error: " plus the message. Opens and closes the connection itself.
    ''' </summary>
    Private Function SaveAndDisplayData2(ByVal strTableName As String, ByVal strColName As String, _
        ByVal intOrderID As Integer) As String

        Try
            Dim strFilePath As String
            strFilePath = Application.StartupPath & "\" & strColName & ".xml"

            Dim strSql As String
            strSql = "SELECT " & strColName & " FROM " & strTableName
            If intOrderID > 0 Then
                strSql &= " WHERE OrderID = " & intOrderID.ToString & "; "
            ElseIf strColName.Contains("Order") Then
                strSql &= " WHERE OrderID = " & alOrderIDs(alOrderIDs.Count - 1).ToString _
                    & "; "
            End If
            cmNwind.CommandText = strSql

            cnNwind.Open()
            Dim xrSource As XmlReader = cmNwind.ExecuteXmlReader
            Dim xdConverted As XmlWriter = Nothing

            sbXML = New StringBuilder()
            Dim settings As New XmlWriterSettings
            With settings
                .Encoding = System.Text.Encoding.Unicode
                .Indent = True
                .IndentChars = "  "
                .OmitXmlDeclaration = False
                .ConformanceLevel = ConformanceLevel.Document
            End With
            xdConverted = XmlWriter.Create(sbXML, settings)

            With xrSource
                ' MoveToContent skips to the root element so that WriteNode copies the whole
                ' document; the writer adds its own declaration and indentation.
                .MoveToContent()
                xdConverted.WriteNode(xrSource, False)
                xdConverted.Flush()
                xdConverted.Close()
            End With
            cnNwind.Close()
            Return sbXML.ToString

        Catch ex As Exception
            Return "Error: " & ex.Message
        Finally
            cnNwind.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checking binds OrderXML1 to a schema collection built from OrderXML1.xsd and shows that
    ''' collection; unchecking returns the column to untyped xml. Both paths drop and re-add the
    ''' column, so its documents and XML indexes are gone afterwards. That is why a checked Index
    ''' box leads to a prompt about rebuilding the indexes now or later.
    ''' </summary>
    Private Sub chkOrderXML1Schema_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOrderXML1Schema.CheckedChanged
        ' A bypassed call clears the flag itself, so one bypass covers one event of a schema
        ' handler.
        If blnBypassHandler Then
            blnBypassHandler = False
            Return
        Else
            btnExecuteOrders.Enabled = False
        End If
        Cursor = Cursors.WaitCursor
        txtOrderSQL.Text = ""
        txtOrdersXQResult.Text = ""
        Dim strTableName As String = "Orders"
        ' Determine whether to add or drop the schema collection for the column

        If chkOrderXML1Schema.Checked Then
            txtOrderSQL.Text = CreateXmlSchemaCollection(strTableName, "OrderXML1")
            ' The empty namespace returns the whole collection.
            txtOrdersXQResult.Text = ReadXmlSchemaCollection("OrderXML1", "") & vbCrLf
        Else
            txtOrderSQL.Text = DropXmlSchemaCollection(strTableName, "OrderXML1")
        End If

        ' Give user option to complete table refill with or without indexes in place
        If chkOrderXML1Index.Checked Then
            Dim strIndexPrompt As String = "Repopulating the " & strTableName & _
                "'s OrderXML1 column is faster without indexes." & vbCrLf & vbCrLf & _
                "Do you want to defer adding indexes until after adding documents?"
            ' No rebuilds the indexes on the now-empty column using the current secondary boxes.
            ' Yes unchecks the Index box under the flag, so the index handler doesn't try to drop
            ' indexes that no longer exist.
            If MsgBox(strIndexPrompt, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, _
                "The Dropped xml Column had Indexes") = MsgBoxResult.No Then
                CreateOrderXMLIndexes(strTableName, "OrderXML1")
            Else
                blnBypassHandler = True
                chkOrderXML1Index.Checked = False
                blnBypassHandler = False
            End If
        End If

        ' Restore cursor after settings run
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Works like the OrderXML1 handler, except that it shows the collection's four schemas one
    ''' target namespace at a time (SalesOrder, BillTo, SalesContact, ShipTo) and joins them.
    ''' </summary>
    Private Sub chkOrderXML2Schema_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOrderXML2Schema.CheckedChanged
        If blnBypassHandler Then
            blnBypassHandler = False
            Return
        Else
            btnExecuteOrders.Enabled = False
        End If
        Cursor = Cursors.WaitCursor
        txtOrderSQL.Text = ""
        txtOrdersXQResult.Text = ""

        Dim strTableName As String = "Orders"
        ' Determine whether to add or drop the schema collection for the column

        If chkOrderXML2Schema.Checked Then
            txtOrderSQL.Text = CreateXmlSchemaCollection(strTableName, "OrderXML2")
            ' Each call overwrites OrderXML2SchemaColl.xsd and returns its text, so the four
            ' results are joined here rather than on disk.
            txtOrdersXQResult.Text = ReadXmlSchemaCollection( _
                "OrderXML2", "http://www.northwind.com/schemas/SalesOrder")
            txtOrdersXQResult.Text &= ReadXmlSchemaCollection( _
                "OrderXML2", "http://www.northwind.com/schemas/BillTo")
            txtOrdersXQResult.Text &= ReadXmlSchemaCollection( _
                "OrderXML2", "http://www.northwind.com/schemas/SalesContact")
            txtOrdersXQResult.Text &= ReadXmlSchemaCollection( _
                "OrderXML2", "http://www.northwind.com/schemas/ShipTo") & vbCrLf
        Else
            txtOrderSQL.Text = DropXmlSchemaCollection(strTableName, "OrderXML2")
        End If

        ' Give user option to complete table refill with or without indexes in place
        If chkOrderXML2Index.Checked Then
            Dim strIndexPrompt As String = "Repopulating the " & strTableName & _
                "'s OrderXML2 column is faster without indexes." & vbCrLf & vbCrLf & _
                "Do you want to defer adding indexes until after adding documents?"
            If MsgBox(strIndexPrompt, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "The Dropped xml Column had Indexes") = MsgBoxResult.No Then
                CreateOrderXMLIndexes(strTableName, "OrderXML2")
            Else
                blnBypassHandler = True
                chkOrderXML2Index.Checked = False
                blnBypassHandler = False
            End If
        End If

        ' Restore cursor after settings run
        Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Asks xml_schema_namespace for the collection strColName &amp; "SchemaColl", optionally
    ''' filtered to the xs:schema with the given targetNamespace. It writes the result, indented, to
    ''' strColName &amp; "SchemaColl.xsd" in the startup folder and returns that file's text. Any
    ''' error returns the message. The connection is opened here, so it must be closed on entry.
    ''' </summary>
    Private Function ReadXmlSchemaCollection(ByVal strColName As String, _
        ByVal strNamespace As String) As String
        Try

            ' Query the schema collection to return the schema
            Dim strSql As String = "SELECT xml_schema_namespace(N'dbo',N'" & strColName & "SchemaColl')"

            ' Add .query for namespace if present
            If strNamespace.Length > 0 Then
                ' The xs prefix is predeclared in SQL Server's XQuery, so the filter needs no
                ' namespace declaration.
                strSql &= ".query('/xs:schema[@targetNamespace=" & _
                    """" & strNamespace & """]')"
            End If

            cmNwind.CommandText = strSql

            cnNwind.Open()
            Dim xrSource As XmlReader = cmNwind.ExecuteXmlReader()
            Dim strFilePath As String = Application.StartupPath & _
                "\" & strColName & "SchemaColl.xsd"

            Using xwNewFile As New XmlTextWriter(strFilePath, System.Text.Encoding.Unicode)
                With xwNewFile
                    .Formatting = Formatting.Indented
                    xrSource.MoveToContent()
                    xwNewFile.WriteNode(xrSource, False)
                    .Flush()
                    .Close()
                End With
            End Using
            xrSource.Close()

            ' read the file
            If File.Exists(strFilePath) Then
                Return File.ReadAllText(strFilePath)
            Else
                Return strSql & vbCrLf & " did not find a schema."
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            cnNwind.Close()
        End Try

    End Function
    ''' <summary>
    ''' Makes strColName a typed column. It reads strColName &amp; ".xsd" from the startup folder,
    ''' drops the column's XML indexes, and runs one batch that drops the column, creates the
    ''' collection from the file text and re-adds the column as xml (DOCUMENT ...). DOCUMENT means
    ''' each stored value must be a single document with one root element. Returns the batch under a
    ''' fill hint, "Error" when ExecuteNonQuery doesn't return -1, the missing-file message, or an
    ''' exception message.
    ''' </summary>
    Private Function CreateXmlSchemaCollection(ByVal strTableName As String, ByVal strColName As String) As String
        Try

            Dim strSql As String = Nothing
            ' Read the .xsd files 
            Dim strSchemaFile As String = Application.StartupPath & "\" & strColName & ".xsd"
            If File.Exists(strSchemaFile) Then
                ' open the file for reading and write to the table
                Dim strSchema As String = File.ReadAllText(strSchemaFile)

                DropXMLIndexes(strTableName, strColName, False)

                ' Drop xml column if present and add a new xml column
                strSql = "ALTER TABLE " & strTableName & " DROP COLUMN " & _
                    strColName & "; " & vbCr & vbLf
                strSql &= "CREATE XML SCHEMA COLLECTION " & strColName & "SchemaColl " & vbCr & vbLf
                ' The whole schema text is sent inside this N'...' literal.
                strSql &= "AS N'" & strSchema & "'; " & vbCr & vbLf

                strSql &= "ALTER TABLE " & strTableName & " ADD " & _
                    strColName & " xml (DOCUMENT " & strColName & "SchemaColl) NULL; "

                ' replace tabs with 2 spaces 
                strSql = Replace(strSql, vbTab, "  ")

                cmNwind.CommandText = strSql
                If cnNwind.State <> ConnectionState.Open Then cnNwind.Open()
                If cmNwind.ExecuteNonQuery = -1 Then
                    cnNwind.Close()
                    Return "-- Click Fill " & strColName & " to repopulate the column" _
                        & vbCr & vbLf & strSql
                Else
                    cnNwind.Close()
                    Return "Error"
                End If
            Else
                Return "File '" & strSchemaFile & "' is missing."
            End If

        Catch ex As Exception
            Return ex.Message
        Finally
            cnNwind.Close()
        End Try

    End Function
    ''' <summary>
    ''' Checking creates pidx_OrderXML1 plus whichever secondary indexes are checked, then lists the
    ''' table's index statistics. Unchecking drops all four OrderXML1 indexes and may reset the
    ''' secondary boxes. This handler only reads the flag and, unlike the schema handlers, never
    ''' clears it.
    ''' </summary>
    Private Sub chkOrderXML1Index_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOrderXML1Index.CheckedChanged

        If blnBypassHandler Then Return

        btnExecuteOrders.Enabled = False
        blnGetIndexStats = True

        ' clear text boxes
        txtOrderSQL.Text = ""
        txtOrdersXQResult.Text = ""

        Dim strTableName As String = "Orders"
        ' Determine whether to add or drop the xml indexes for the column
        If chkOrderXML1Index.Checked Then
            ' Add the xml primary index and, optionally, the secondary indexes
            txtOrderSQL.Text = CreateOrderXMLIndexes(strTableName, "OrderXML1")

            ' OrderXML column
            txtOrdersXQResult.Text = GetXMLIndexStats(strTableName, "OrderXML1")
            ' When pidx_OrderXML1 isn't among the statistics lines, a note is appended that the
            ' index stats appear once the column has content.
            If txtOrdersXQResult.Text.Contains("pidx_OrderXML1") = False Then
                txtOrdersXQResult.Text &= "Index Name: ?idx_OrderXML1 stats " & _
                    "won't appear until you add some XML content."
            End If

        Else
            txtOrderSQL.Text = DropXMLIndexes(strTableName, "OrderXML1", False)
        End If

        ' Restore cursor 
        Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Mirrors the OrderXML1 index handler for OrderXML2 and its four indexes.
    ''' </summary>
    Private Sub chkOrderXML2Index_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOrderXML2Index.CheckedChanged

        If blnBypassHandler Then Return

        btnExecuteOrders.Enabled = False
        blnGetIndexStats = True
        ' clear text boxes
        txtOrderSQL.Text = ""
        txtOrdersXQResult.Text = ""

        Dim strTableName As String = "Orders"
        ' Determine whether to add or drop the xml indexes for the column
        If chkOrderXML2Index.Checked Then
            ' Add the xml primary index and, optionally, the secondary indexes
            txtOrderSQL.Text = CreateOrderXMLIndexes(strTableName, "OrderXML2")

            ' OrderXML column
            txtOrdersXQResult.Text = GetXMLIndexStats(strTableName, "OrderXML2")
            ' The statistics list every index on Orders.
            If txtOrdersXQResult.Text.Contains("pidx_OrderXML2") = False Then
                txtOrdersXQResult.Text &= "Index Name: ?idx_OrderXML2 stats " & _
                    "won't appear until you add some XML content."
            End If
        Else
            txtOrderSQL.Text = DropXMLIndexes(strTableName, "OrderXML2", False)
        End If

        ' Restore cursor 
        Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Builds one batch: CREATE PRIMARY XML INDEX pidx_&lt;col&gt;, then a PATH, VALUE or PROPERTY
    ''' secondary (sidx_path_, sidx_value_, sidx_prop_) for each box checked, each USING the
    ''' primary. The run is timed into txtTime, and controls are disabled meanwhile. The command
    ''' timeout is raised to 300 and set back to 30 in Finally. A primary XML index requires a
    ''' clustered primary key on the table.
    ''' </summary>
    Private Function CreateOrderXMLIndexes(ByVal strTableName As String, ByVal strColName As String) As String
        OrdersControlState(False)
        ClearTimingData()

        ' instantiate a timer and set the cursor
        objTimer = New Stopwatch()
        Cursor = Cursors.WaitCursor
        My.Application.DoEvents()

        Dim strXmlIndexes As String = Nothing
        cmNwind.CommandTimeout = 300
        Try

            ' define the primary index
            strXmlIndexes = "CREATE PRIMARY XML INDEX pidx_" & strColName & " ON " & _
                strTableName & " (" & strColName & "); " & vbCrLf

            ' define the 3 secondary indexes based on checkbox state
            If strColName.Contains("XML1") And chkOrderXML1IndexPath.Checked Or _
                strColName.Contains("XML2") And chkOrderXML2IndexPath.Checked Then
                strXmlIndexes &= "CREATE XML INDEX sidx_path_" & strColName & _
                    " ON " & strTableName & " (" & strColName & ") " & _
                                "USING XML INDEX " & "pidx_" & _
                                strColName & " FOR PATH; " & vbCrLf
            End If

            If strColName.Contains("XML1") And chkOrderXML1IndexValue.Checked Or _
                strColName.Contains("XML2") And chkOrderXML2IndexValue.Checked Then
                strXmlIndexes &= "CREATE XML INDEX sidx_value_" & strColName & _
                    " ON " & strTableName & " (" & strColName & ") " & _
                                "USING XML INDEX " & "pidx_" & _
                                strColName & " FOR VALUE; " & vbCrLf
            End If

            If strColName.Contains("XML1") And chkOrderXML1IndexProp.Checked Or _
                strColName.Contains("XML2") And chkOrderXML2IndexProp.Checked Then
                strXmlIndexes &= "CREATE XML INDEX sidx_prop_" & strColName & _
                    " ON " & strTableName & " (" & strColName & ") " & _
                                "USING XML INDEX " & "pidx_" & _
                                strColName & " FOR PROPERTY; " & vbCrLf
            End If

            ' The primary index is first in the batch because each secondary names it in USING XML
            ' INDEX.
            cmNwind.CommandText = strXmlIndexes

            If cnNwind.State <> ConnectionState.Open Then cnNwind.Open()

            objTimer.Start("")
            cmNwind.ExecuteNonQuery()
            txtTime.Text = objTimer.ElapsedTime.ToString("#0.000")
            objTimer.Done()

            cnNwind.Close()
            ' Success returns the statements under a fill hint; the Catch returns the error
            ' message followed by the same statements.
            Return "-- Click Fill " & strColName & " to repopulate the Orders column" _
                & vbCrLf & strXmlIndexes

        Catch ex As Exception
            Return ex.Message & vbCrLf & vbCrLf & strXmlIndexes
        Finally
            cnNwind.Close()
            cmNwind.CommandTimeout = 30
            OrdersControlState(True)
            Cursor = Cursors.Default
        End Try

    End Function
    ''' <summary>
    ''' Looks up the object_id of the table named Orders, whatever strTableName is, then joins
    ''' sys.dm_db_index_physical_stats in LIMITED mode to sys.indexes. It formats one line per index
    ''' in index_id order, e.g. "Index Name: pidx_OrderXML1, Type: PRIMARY XML INDEX, Pages: 1,234,
    ''' Avg. Frag: 0.57%". Returns Nothing when no rows come back, and the message on error.
    ''' </summary>
    Private Function GetXMLIndexStats(ByVal strTableName As String, _
        ByVal strColName As String) As String
        Try

            Dim strSQL As String = "SELECT object_id FROM sys.objects WHERE name = 'Orders'"

            Dim strResult As String = Nothing

            cmNwind.CommandText = strSQL
            cnNwind.Open()

            ' The numeric object_id is concatenated straight into the function call below.
            Dim indexedTableID As String = cmNwind.ExecuteScalar.ToString()
            strSQL = "SELECT ix.name, dm.index_type_desc, dm.page_count, " & _
                "dm.avg_fragmentation_in_percent FROM sys.dm_db_index_physical_stats " & _
                "(DB_ID(), " & indexedTableID & ", NULL, NULL, 'LIMITED') AS dm " & _
                "INNER JOIN sys.indexes ix ON dm.object_id = ix.object_id AND " & _
                "dm.index_id = ix.index_id ORDER BY ix.index_id;"
            cmNwind.CommandText = strSQL

            Dim dr As SqlDataReader = cmNwind.ExecuteReader
            With dr
                If .HasRows Then
                    Do While .Read
                        ' page_count is bigint and avg_fragmentation_in_percent is float, hence
                        ' GetInt64 and GetDouble.
                        strResult &= "Index Name: " & .GetString(0) & ", " & _
                            "Type: " & .GetString(1) & ", " & _
                            "Pages: " & .GetInt64(2).ToString("#,##0") & ", " & _
                            "Avg. Frag: " & .GetDouble(3).ToString("#0.00") & "%"
                        strResult &= vbCr & vbLf
                    Loop
                End If
                .Close()
            End With

            cnNwind.Close()
            blnGetIndexStats = False
            Return strResult
        Catch ex As Exception
            Return ex.Message
        Finally
            cnNwind.Close()
        End Try

    End Function
    ''' <summary>
    ''' txtTime is emptied before chkBytes is unchecked, so the chkBytes handler, if it fires, only
    ''' swaps labels and recomputes nothing.
    ''' </summary>
    Private Sub ClearTimingData()
        txtRows.Text = ""
        txtTime.Text = ""
        txtRowsPerSec.Text = ""
        chkBytes.Checked = False
    End Sub

    ''' <summary>
    ''' exist() returns 1 when the path matches, so the WHERE clause keeps orders whose ShipCountry
    ''' is USA, and query() returns each whole Order element. data() compares the element's typed
    ''' value with the string.
    ''' </summary>
    Private Sub rbXQuery1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbXQuery1.CheckedChanged
        txtOrdersXQResult.Text = ""
        txtOrderSQL.Text = "-- Uses the 'exists' method as a WHERE clause qualifier" & _
            vbCrLf & vbCrLf
        txtOrderSQL.Text &= "SELECT OrderXML1.query('for $Result in /Order return $Result') FROM Orders WHERE OrderXML1.exist('/Order[data(ShipCountry)=""USA""]') = 1;" & strClick
        btnExecuteOrders.Enabled = True

    End Sub

    ''' <summary>
    ''' Declares the nwso and nwbt prefixes inside each XQuery string and filters on the OrderDate
    ''' attribute as xs:dateTime over a one-year range. It joins Customers by comparing CustomerID
    ''' with value(), whose path needs [1] because value() accepts only a singleton. sql:column
    ''' pulls the Customers row's Phone and Fax into the built element, and the if adds ShipFax only
    ''' when Fax isn't NULL.
    ''' </summary>
    Private Sub rbXQuery2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbXQuery2.CheckedChanged
        txtOrdersXQResult.Text = ""
        txtOrderSQL.Text = "-- Uses xs:date and multiple WHERE criteria for a date range (tests " & _
            "secondary indexes)" & vbCrLf & "-- Adds renamed fields from the Customers table with " & _
            "a value-based join, sql:column," & vbCrLf & "-- and an if ... then ... else " & _
            "conditional expression " & vbCrLf & vbCrLf
        txtOrderSQL.Text &= "SELECT OrderXML2.query('declare namespace nwso=""http://www.northwind.com/schemas/SalesOrder""; " & _
        "declare namespace nwbt=""http://www.northwind.com/schemas/BillTo""; for $Result " & _
            "in /nwso:SalesOrder return " & vbCrLf & _
            "<SalesOrder>" & vbCrLf & _
            "  <SalesOrderDate>{data($Result/@nwso:OrderDate)}</SalesOrderDate>" & vbCrLf & _
            "  <SalesOrderNum>{data($Result/@nwso:OrderID)}</SalesOrderNum>" & vbCrLf & _
            "  <Name>{data($Result/nwbt:BillTo/nwbt:Name)}</Name>" & vbCrLf & _
            "  <ShipPhone>{sql:column(""Customers.Phone"")}</ShipPhone>" & vbCrLf & _
            "  {if (not(empty(sql:column(""Customers.Fax"")))) then" & vbCrLf & _
            "     <ShipFax>{sql:column(""Customers.Fax"")}</ShipFax>" & vbCrLf & _
            "   else ()} " & vbCrLf & _
            "</SalesOrder>') " & vbCrLf & _
        "FROM Orders, Customers WHERE " & vbCrLf & _
        "OrderXML2.exist('declare namespace nwso=""http://www.northwind.com/schemas/SalesOrder""; " & vbCrLf & _
        "/nwso:SalesOrder/@nwso:OrderDate[.>= xs:dateTime(""1996-07-10T00:00:00Z"") and " & vbCrLf & _
        "  .<= xs:dateTime(""1997-07-10T00:00:00Z"")]') = 1 AND " & vbCrLf & _
        "Customers.CustomerID = OrderXML2.value('declare namespace nwso=""http://www.northwind.com/schemas/SalesOrder"";" & vbCrLf & _
        "(/nwso:SalesOrder/@nwso:CustomerID)[1]', 'nvarchar(5)'); " & strClick
        btnExecuteOrders.Enabled = True

    End Sub

    ''' <summary>
    ''' For each order, counts LineItem elements and sums and averages their Extended values,
    ''' rounding each. xs:string turns the number into text so concat can prefix "$".
    ''' </summary>
    Private Sub rbXQuery3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbXQuery3.CheckedChanged
        txtOrdersXQResult.Text = ""
        txtOrderSQL.Text = "-- Examples of count, sum, average, round, concat, and string functions " & vbCrLf & vbCrLf
        txtOrderSQL.Text &= "SELECT OrderXML2.query('declare namespace nwso=""http://www.northwind.com/schemas/SalesOrder""; " & _
        "for $Result in /nwso:SalesOrder return " & vbCrLf & _
        "<SalesOrder> " & vbCrLf & _
        "<SalesOrderNum>{data($Result/@nwso:OrderID)}</SalesOrderNum> " & vbCrLf & _
        "<SalesOrderDate>{data($Result/@nwso:OrderDate)}</SalesOrderDate> " & vbCrLf & _
        "<LineItemsCount>{count($Result/nwso:LineItems/nwso:LineItem)}</LineItemsCount> " & vbCrLf & _
        "<LineItemsValue>" & vbCrLf & _
"{concat(""$"", xs:string(round(sum($Result/nwso:LineItems/nwso:LineItem/nwso:Extended))))} " & vbCrLf & _
        "</LineItemsValue> " & vbCrLf & _
        "<LineItemsAverage> " & vbCrLf & _
"{concat(""$"", xs:string(round(avg($Result/nwso:LineItems/nwso:LineItem/nwso:Extended))))} " & vbCrLf & _
        "</LineItemsAverage> " & vbCrLf & _
        "</SalesOrder>') FROM Orders; " & strClick
        btnExecuteOrders.Enabled = True

    End Sub
    ''' <summary>
    ''' Leaves only instructional comment lines, so the user types or pastes the expression below
    ''' them.
    ''' </summary>
    Private Sub rbXQueryClear_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbXQueryClear.CheckedChanged
        txtOrdersXQResult.Text = ""
        txtOrderSQL.Text = "-- Paste an XQuery expression from the XQuery.txt file in the ...\bin folder" & vbCrLf & _
            "-- or type your own XQuery expression below." & vbCrLf & vbCrLf
        btnExecuteOrders.Enabled = True
    End Sub

    ''' <summary>
    ''' Saves the SQL box text first because TestOrderXMLDocuments may run the Fill handlers, which
    ''' overwrite it; the text is put back before executing. Text of 10 characters or fewer is
    ''' treated as empty.
    ''' </summary>
    Private Sub btnExecuteOrders_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExecuteOrders.Click
        Dim strSQL As String = txtOrderSQL.Text
        TestOrderXMLDocuments()
        txtOrderSQL.Text = ""
        My.Application.DoEvents()
        btnExecuteOrders.Enabled = True
        txtOrderSQL.Text = strSQL

        If txtOrderSQL.Text.Length > 10 Then
            ' Results are wrapped in a SalesOrders root, with the progress bar scaled to 830 rows
            ' and progress updates left on.
            txtOrdersXQResult.Text = GetXQueryResult(txtOrderSQL.Text, "SalesOrders", _
                830, True, True, False)
        Else
            txtOrdersXQResult.Text = "Please type an XQuery expression in the upper text box."
        End If

    End Sub

    ''' <summary>
    ''' Counts the non-NULL rows in each xml column. If either count is 0 it offers to fill them,
    ''' and OK calls the Fill handler for each empty column directly with Nothing arguments, then
    ''' sets both start IDs to one past the highest OrderID. Cancel leaves the columns as they are,
    ''' and the caller still runs its query.
    ''' </summary>
    Private Sub TestOrderXMLDocuments()
        ' tests whether the OrderXML1 and OrderXML2 columns contain documents
        Dim XML1Rows, XML2Rows As Integer
        Dim strSql As String = Nothing
        My.Application.DoEvents()
        Try
            strSql = "SELECT COUNT(OrderID) FROM Orders WHERE OrderXML1 IS NOT NULL"
            cnNwind.Open()
            cmNwind.CommandText = strSql
            XML1Rows = CInt(cmNwind.ExecuteScalar())

            strSql = "SELECT COUNT(OrderID) FROM Orders WHERE OrderXML2 IS NOT NULL"
            cmNwind.CommandText = strSql
            XML2Rows = CInt(cmNwind.ExecuteScalar())
            ' Closed before the Fill handlers run, because they open the connection themselves.
            cnNwind.Close()

            ' Give user option to load the sample xml documents
            ' Skipped if the XML doc columns both contain rows from the last load, which occurs
            ' if you've set the DropOrdersXMLOnStart user setting to False
            If XML1Rows = 0 Or XML2Rows = 0 Then
                Dim strFillQuery As String = "The OrderXML1 and/or OrderXML2 columns " & _
                    "aren't populated with XML documents, which are required for XQuery " & _
                    "examples. " & vbCrLf & vbCrLf & _
                    "Click OK to populate the columns with the default settings. " & vbCrLf & vbCrLf & _
                    "Click Cancel to specify initial XML index and XmlSchemaCollection settings" & _
                    ", then fill both tables."
                strFillQuery &= "To prevent this message from appearing, set the DropXmlOrdersOnStart" & _
                    " application-level setting to False, which retains the tables' content between " & _
                    "sessions."
                If MsgBox(strFillQuery, MsgBoxStyle.Information Or MsgBoxStyle.OkCancel, _
                    "OrderXML Documents are Missing") = MsgBoxResult.Ok Then
                    ' populate the missing orders xml columns with documents
                    If XML1Rows = 0 Then btnFillOrderXML1_Click(Nothing, Nothing)
                    If XML2Rows = 0 Then btnFillOrderXML2_Click(Nothing, Nothing)
                    ' Set the starting xml column ID for subsequent insert and update rows
                    intXML1Start = CInt(alOrderIDs.Item(alOrderIDs.Count - 1)) + 1
                    intXML2Start = intXML1Start
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "TestOrderXMLDocuments Exception")
        Finally
            cnNwind.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs strXQL and wraps each row's first column, which must be xml, as a child of a
    ''' &lt;strRootName&gt; element. It times the run and returns up to 1,000,000 characters. With
    ''' blnCloseConn True the connection is closed after reading.
    ''' </summary>
    Private Function GetXQueryResult(ByVal strXQL As String, ByVal strRootName As String, _
        ByVal intMaxRows As Integer, ByVal blnSqlXml As Boolean, _
        ByVal blnCloseConn As Boolean, ByVal blnIsRandom As Boolean) As String

        Dim r As XmlReader
        Dim w As XmlWriter = Nothing
        sbXML = New StringBuilder
        intRows = 0
        lngBytes = 0
        dblTime = 0
        ClearTimingData()

        Dim settings As New XmlWriterSettings
        With settings
            .Encoding = System.Text.Encoding.Unicode
            .Indent = True
            .IndentChars = "  "
            .OmitXmlDeclaration = False
            .ConformanceLevel = ConformanceLevel.Document
        End With
        ' Every row is written under one root element into sbXML, the same builder that the timing
        ' and truncation steps below measure.
        w = XmlWriter.Create(sbXML, settings)

        objTimer = New Stopwatch()
        pbFillColumn.Maximum = intMaxRows
        pbFillColumn.Value = 0
        My.Application.DoEvents()

        Try
            txtOrdersXQResult.Text = ""

            ' Submit the XQuery request
            cmNwind.CommandText = strXQL
            cnNwind.Open()
            Dim dr As SqlDataReader = cmNwind.ExecuteReader

            ' The timer starts only when rows exist; the no-rows text then goes through the same
            ' timing and return steps.
            If dr.HasRows Then
                objTimer.Start("")
                w.WriteStartElement(strRootName)
                Try
                    ' Each row's column 0 is read as SqlXml and copied with WriteNode under the
                    ' root, so three rows each holding a SalesOrder give one SalesOrders element
                    ' with three SalesOrder children.
                    Do While dr.Read
                        ' write each xml document to the writer
                        ' get the sqlxml object from the reader
                        Dim sx As SqlXml = dr.GetSqlXml(0)
                        ' read it
                        r = sx.CreateReader
                        r.MoveToContent()
                        ' write it
                        w.WriteNode(r, False)

                        ' The bar and UI update when the count so far is 0, 50, 100 and so on;
                        ' blnIsRandom True skips these updates entirely.
                        If blnIsRandom OrElse intRows Mod 50 <> 0 Then
                        Else
                            pbFillColumn.Value = intRows
                            My.Application.DoEvents()
                        End If
                        intRows += 1
                    Loop
                    w.WriteEndElement()
                    w.Flush()
                    w.Close()
                Catch ex As Exception
                    ' GetSqlXml throws InvalidCastException ("Specified cast is not valid") when
                    ' column 0 isn't xml, such as a scalar COUNT. The partial XML is then
                    ' discarded and the current row's value is returned as plain text with intRows
                    ' set to 1.
                    If ex.Message.Contains("Specified cast") Then
                        w.Close()
                        sbXML.Length = 0
                        sbXML.Append(dr.GetValue(0).ToString)
                        intRows = 1
                    Else
                        Throw
                    End If
                End Try

            Else
                sbXML.Append("XQuery expression returned no rows. ")
            End If

            dblTime = objTimer.ElapsedTime()
            pbFillColumn.Value = pbFillColumn.Maximum
            objTimer.Done()

            lngBytes = sbXML.Length

            ' Times under 1 get six decimals so short runs don't show as 0.000.
            If dblTime < 1 Then txtTime.Text = dblTime.ToString("0.000000") Else _
                txtTime.Text = dblTime.ToString("0.000")

            If chkBytes.Checked Then
                ' Example: 45,300 characters in 0.25 gives 45.3 KChars and 181.2 per second.
                Dim dblKbytes As Double = lngBytes / 1000
                If dblKbytes > 1 Then txtRows.Text = dblKbytes.ToString("#0.0") _
                    Else txtRows.Text = dblKbytes.ToString("0.000")

                txtRowsPerSec.Text = (dblKbytes / dblTime).ToString("#0.0")
            Else
                txtRows.Text = intRows.ToString("#,##0")
                txtRowsPerSec.Text = (intRows / dblTime).ToString("#,##0.00")
            End If

            If Not dr.IsClosed Then dr.Close()
            If blnCloseConn Then
                cnNwind.Close()
            End If

            ' truncate very large results
            If sbXML.Length > 1000000 Then sbXML.Length = 1000000
            Return sbXML.ToString
        Catch ex As Exception
            ' A NullReferenceException, whose message begins "Object reference not set", is
            ' reported as a NULL result.
            If ex.Message.Contains("Object reference not set") Then
                Return "XQuery expression returned NULL."
            Else
                Return ex.Message
            End If
        Finally
            ' Closes the connection on every exit, including runs where blnCloseConn is False.
            cnNwind.Close()
        End Try
    End Function

#End Region

End Class
