Imports System.Configuration
Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

''' <summary>
''' Starts the SQL Server stand-in on port 11533 for the XQuery programs' tests, and stops it after
''' them.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Public Shared ReadOnly strBin As String = Path.GetDirectoryName(GetType(StandInFixture).Assembly.Location)
    Private ReadOnly prcStandIn As Process = StartStandIn(11533, Path.Combine(strBin, "Northwind.xml"))

    ''' <summary>
    ''' Starts a stand-in on intPort with the data in strDataFile, and waits till it listens.
    ''' </summary>
    Public Shared Function StartStandIn(ByVal intPort As Integer, ByVal strDataFile As String) As Process
        Dim prc As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(strBin, "SqlServerStandIn.exe") & """ " & _
            intPort & " """ & strDataFile & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        For i As Integer = 1 To 100
            Try
                Using tcp As New TcpClient("127.0.0.1", intPort)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return prc
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        prcStandIn.Kill()
        ' The next tests' stand-in is a new server
        SqlClient.SqlConnection.ClearAllPools()
    End Sub
End Class

''' <summary>
''' The jobs of an XQuery program, run through its real form against the stand-in. Every load drops
''' and adds back the xml columns (DropOrdersXMLOnStart), so each test starts from empty columns.
''' Message boxes are closed as they open and their texts kept in alMessages.
''' </summary>
Public MustInherit Class XQueryFormTests
    Implements IClassFixture(Of StandInFixture), IDisposable

    Protected frm As Form
    Protected ReadOnly alMessages As New List(Of String)
    Private ReadOnly tmrMessages As New Timer With {.Interval = 50}

    ''' <summary>
    ''' The timer starts before the form is shown. A modal message box opened during the form's Load
    ''' runs its own message loop, and only a timer already running can close it from there.
    ''' </summary>
    Protected Sub New(ByVal frmProgram As Form)
        AddHandler tmrMessages.Tick, AddressOf CloseMessageBoxes
        tmrMessages.Start()
        frm = Open(frmProgram, 11533, True)
    End Sub

    ''' <summary>
    ''' Shows the program against the stand-in on intPort, with its DropOrdersXMLOnStart setting.
    ''' </summary>
    Protected Function Open(ByVal frmProgram As Form, ByVal intPort As Integer, ByVal blnDropOnStart As Boolean) As Form
        ' The program's own settings
        Dim settings As ApplicationSettingsBase = CType(frmProgram.GetType().Assembly.GetType(frmProgram.GetType().Namespace & ".Settings") _
            .GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        settings("NorthwindConnection") = "Data Source=127.0.0.1," & intPort & ";Initial Catalog=Northwind;User ID=northwind;Password=northwind"
        settings("DropOrdersXMLOnStart") = blnDropOnStart
        frmProgram.Show()
        Return frmProgram
    End Function

    ''' <summary>
    ''' Runs every 50 ms and closes at most one message box per tick. Closing a form removes it from
    ''' Application.OpenForms, so the loop exits rather than go on enumerating a changed collection.
    ''' </summary>
    Private Sub CloseMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each frmOpen As Form In Application.OpenForms
            If frmOpen.GetType().Name <> "MessageBoxForm" Then Continue For
            ' Mono's message box keeps its text in this field
            alMessages.Add(CStr(frmOpen.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(frmOpen)))
            frmOpen.Close()
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' The timer is stopped first so that no tick runs against a form being closed. frm may have
    ''' been replaced by a test, so the form closed here is always the one shown last.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        tmrMessages.Stop()
        frm.Close()
    End Sub

    ''' <summary>
    ''' Controls.Find with True searches nested containers too. A missing name gives an empty array
    ''' and so an index error, and a control of another type makes CType fail.
    ''' </summary>
    Protected Function Ctl(Of T As Control)(ByVal strName As String) As T
        Return CType(frm.Controls.Find(strName, True)(0), T)
    End Function

    Protected Function Text(ByVal strName As String) As String
        Return Ctl(Of Control)(strName).Text
    End Function

    Protected Sub Click(ByVal strButton As String)
        Ctl(Of Button)(strButton).PerformClick()
    End Sub

    Protected Sub Check(ByVal strBox As String, ByVal blnChecked As Boolean)
        Ctl(Of CheckBox)(strBox).Checked = blnChecked
    End Sub

    <Fact>
    Public Sub LoadShowsInstructions()
        ' No message box may have been opened by the load itself.
        Assert.Empty(alMessages)
        Assert.StartsWith("-- Click Fill OrderXML1 and Fill OrderXML2", Text("txtOrderSQL"))
        Assert.True(Ctl(Of Button)("btnFillOrderXML1").Enabled)
    End Sub

    <Fact>
    Public Sub FillOrderXML1LeavesOutNullColumns()
        Click("btnFillOrderXML1")
        Assert.Equal("16", Text("txtRows"))
        Assert.Contains("FOR XML AUTO, ELEMENTS, TYPE", Text("txtOrderSQL"))
        ' The last order, 7016, hasn't shipped: no ShippedDate element
        Assert.Contains("<OrderID>7016</OrderID>", Text("txtOrdersXQResult"))
        Assert.Contains("<Freight>20.7500</Freight>", Text("txtOrdersXQResult"))
        Assert.DoesNotContain("ShippedDate", Text("txtOrdersXQResult"))
    End Sub

    <Fact>
    Public Sub FillOrderXML2BuildsSalesOrders()
        Click("btnFillOrderXML2")
        Assert.Equal("16", Text("txtRows"))
        Assert.StartsWith("UPDATE Orders SET OrderXML2 = N'<?xml", Text("txtOrderSQL"))
        Dim strDoc As String = Text("txtOrdersXQResult")
        Assert.Contains("<nwso:SalesOrderNumber>7016</nwso:SalesOrderNumber>", strDoc)
        Assert.Contains("<nwst:Name>Prairie Grocers</nwst:Name>", strDoc)
        Assert.Contains("<nwso:ItemsOrdered>", strDoc)
    End Sub

    <Fact>
    Public Sub FillOrderXML2GoesOnPastAnOrderWithoutDetails()
        ' A stand-in of its own, on data where order 7008 has no detail rows
        Dim xdData As XDocument = XDocument.Load(Path.Combine(StandInFixture.strBin, "Northwind.xml"))
        ' Single throws unless exactly one Table element is named "Order Details". Remove then
        ' deletes every Row of it whose OrderID attribute is 7008.
        xdData.Root.Elements("Table").Single(Function(xe) xe.@Name = "Order Details").Elements("Row") _
            .Where(Function(xe) xe.@OrderID = "7008").Remove()
        ' A fixed file name in the temp folder, written over on each run.
        Dim strData As String = Path.Combine(Path.GetTempPath(), "NorthwindWithoutDetails.xml")
        xdData.Save(strData)
        Using prcStandIn As Process = StandInFixture.StartStandIn(11534, strData)
            Try
                frm.Close()
                ' A form closed after Show is disposed and cannot be shown again, so a new
                ' instance of the same program type is opened. Assigning it to frm lets Dispose
                ' close it later.
                frm = Open(CType(Activator.CreateInstance(frm.GetType()), Form), 11534, True)
                Click("btnFillOrderXML2")
                Assert.Equal("16", Text("txtRows"))
                Assert.Contains("<nwso:SalesOrderNumber>7016</nwso:SalesOrderNumber>", Text("txtOrdersXQResult"))
            Finally
                prcStandIn.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SchemaBoxesTypeAndUntypeTheColumns()
        ' Checking the box alone is expected to create the schema collection and show the schema,
        ' with no button clicked.
        Check("chkOrderXML1Schema", True)
        Assert.Contains("CREATE XML SCHEMA COLLECTION OrderXML1SchemaColl", Text("txtOrderSQL"))
        Assert.Contains("<xs:element name=""Order"">", Text("txtOrdersXQResult"))
        Click("btnFillOrderXML1")
        Assert.Equal("16", Text("txtRows"))

        Check("chkOrderXML2Schema", True)
        Assert.Contains("targetNamespace=""http://www.northwind.com/schemas/ShipTo""", Text("txtOrdersXQResult"))
        Assert.Contains("targetNamespace=""http://www.northwind.com/schemas/SalesOrder""", Text("txtOrdersXQResult"))
        Click("btnFillOrderXML2")
        Assert.Equal("16", Text("txtRows"))
        Assert.Contains("<nwso:SalesOrderNumber>7016</nwso:SalesOrderNumber>", Text("txtOrdersXQResult"))
        Assert.DoesNotContain("XML Validation", Text("txtOrdersXQResult"))

        ' Unchecking is expected to end with the column added back untyped and with no "Cannot"
        ' error in the SQL text.
        Check("chkOrderXML2Schema", False)
        Assert.EndsWith("ALTER TABLE Orders ADD OrderXML2 xml NULL;" & vbCrLf, Text("txtOrderSQL"))
        Assert.DoesNotContain("Cannot", Text("txtOrderSQL"))
        ' No message box came from any of the checks or fills above.
        Assert.Empty(alMessages)
    End Sub

    <Fact>
    Public Sub IndexBoxBuildsAndDropsIndexes()
        Click("btnFillOrderXML1")
        ' The path box is checked before the index box, so the path index is built along with the
        ' primary one. The value and property indexes stay unbuilt.
        Check("chkOrderXML1IndexPath", True)
        Check("chkOrderXML1Index", True)
        Assert.Contains("FOR PATH", Text("txtOrderSQL"))
        Assert.Contains("Index Name: pidx_OrderXML1, Type: PRIMARY XML INDEX", Text("txtOrdersXQResult"))
        Assert.Contains("Index Name: sidx_path_OrderXML1, Type: XML INDEX", Text("txtOrdersXQResult"))

        ' The value and property indexes were never built
        Check("chkOrderXML1Index", False)
        Assert.Contains("DROP INDEX sidx_value_OrderXML1 ON Orders;  (Missing)", Text("txtOrderSQL"))
        Assert.Contains("DROP INDEX sidx_path_OrderXML1 ON Orders;  (Dropped)", Text("txtOrderSQL"))
        Assert.Contains("DROP INDEX pidx_OrderXML1 ON Orders;  (Dropped)", Text("txtOrderSQL"))
    End Sub

    <Fact>
    Public Sub KCharsBoxSwitchesTheFigures()
        Click("btnFillOrderXML2")
        ' With chkBytes checked, txtRows shows a size in kilocharacters instead of a count, so it
        ' is expected to differ from 16.
        Check("chkBytes", True)
        Assert.Equal("KChars:", Text("lblRows"))
        Assert.NotEqual("16", Text("txtRows"))
        Check("chkBytes", False)
        Assert.Equal("Rows:", Text("lblRows"))
        Assert.Equal("16", Text("txtRows"))
    End Sub

    ''' <summary>
    ''' Fills both columns, picks the sample and runs Execute XQuery Expression.
    ''' </summary>
    Private Function ExecuteSample(ByVal strSample As String) As String
        ' Both columns are filled first because the samples read from them. Assert.Empty then
        ' catches any message box, which the timer would otherwise close unnoticed.
        Click("btnFillOrderXML1")
        Click("btnFillOrderXML2")
        Ctl(Of RadioButton)(strSample).Checked = True
        Click("btnExecuteOrders")
        Assert.Empty(alMessages)
        Return Text("txtOrdersXQResult")
    End Function

    <Fact>
    Public Sub Sample1ReturnsTheOrdersShippedToUSA()
        Dim strResult As String = ExecuteSample("rbXQuery1")
        ' Nine of the 16 orders have USA as ShipCountry, and each gives one Order element.
        Assert.Equal("9", Text("txtRows"))
        Assert.Equal(9, Regex.Matches(strResult, "<ShipCountry>USA</ShipCountry>").Count)
        Assert.Equal(9, Regex.Matches(strResult, "<Order>").Count)
    End Sub

    <Fact>
    Public Sub Sample2JoinsCustomersInTheDateRange()
        Dim strResult As String = ExecuteSample("rbXQuery2")
        ' Orders 7003 (1996-07-10) to 7013 (1997-07-10)
        Assert.Equal("11", Text("txtRows"))
        Assert.DoesNotContain("<SalesOrderNum>7002</SalesOrderNum>", strResult)
        Assert.DoesNotContain("<SalesOrderNum>7014</SalesOrderNum>", strResult)
        ' 7003's customer has no fax, 7005's has one
        Assert.Matches("<SalesOrderNum>7003</SalesOrderNum>\s*<Name>Cedar Hollow Market</Name>\s*" & _
            "<ShipPhone>\(208\) 555-0178</ShipPhone>\s*</SalesOrder>", strResult)
        Assert.Matches("<SalesOrderNum>7005</SalesOrderNum>\s*<Name>Prairie Grocers</Name>\s*" & _
            "<ShipPhone>\(402\) 555-0111</ShipPhone>\s*<ShipFax>\(402\) 555-0112</ShipFax>", strResult)
    End Sub

    <Fact>
    Public Sub Sample3AddsUpTheLineItems()
        Dim strResult As String = ExecuteSample("rbXQuery3")
        ' 318.74 rounds to $319 and 318.74 / 3 = 106.2467 rounds to $106. So sums and averages are
        ' shown in whole dollars.
        Assert.Equal("16", Text("txtRows"))
        ' 7005: 126.00 + 133.45 + 59.29 = 318.74, average 106.25
        Assert.Matches("<SalesOrderNum>7005</SalesOrderNum>\s*<SalesOrderDate>[^<]*</SalesOrderDate>\s*" & _
            "<LineItemsCount>3</LineItemsCount>\s*<LineItemsValue>\$319</LineItemsValue>\s*" & _
            "<LineItemsAverage>\$106</LineItemsAverage>", strResult)
    End Sub

    <Fact>
    Public Sub BadXQueryShowsItsError()
        Click("btnFillOrderXML1")
        Click("btnFillOrderXML2")
        ' The clear sample lets the test put its own SQL in txtOrderSQL. "/Order[" leaves a
        ' predicate unclosed.
        Ctl(Of RadioButton)("rbXQueryClear").Checked = True
        Ctl(Of TextBox)("txtOrderSQL").Text = "SELECT OrderXML1.query('/Order[') FROM Orders"
        Click("btnExecuteOrders")
        ' The error is expected in the result box with SQL Server's "XQuery [column.query()]:"
        ' prefix, not in a message box.
        Assert.StartsWith("XQuery [OrderXML1.query()]:", Text("txtOrdersXQResult"))
    End Sub

End Class

''' <summary>
''' Runs every Fact of XQueryFormTests against the XQuery program's form, plus the test below.
''' </summary>
Public Class XQueryTests
    Inherits XQueryFormTests

    Public Sub New()
        MyBase.New(New XQuery.XQuery())
    End Sub

    <Fact>
    Public Sub TypedColumnRefusesDocumentThatDoesNotFit()
        Check("chkOrderXML1Schema", True)
        ' The typed column holds an OrderID of "none", which is not a number. The program is
        ' expected to report the validation failure and count no rows.
        CType(frm, XQuery.XQuery).UpdateOrdersXML1( _
            "UPDATE Orders SET OrderXML1 = N'<Order><OrderID>none</OrderID></Order>' WHERE OrderID = @OrderID; ", "OrderXML1")
        Assert.Contains(vbCrLf & "XML Validation:", Text("txtOrdersXQResult"))
        Assert.Equal("0", Text("txtRows"))
    End Sub

End Class

''' <summary>
''' Runs every Fact of XQueryFormTests against the XQueryTestFebCTP program's form, plus the tests
''' below.
''' </summary>
Public Class XQueryTestFebCTPTests
    Inherits XQueryFormTests

    Public Sub New()
        MyBase.New(New XQueryTestFebCTP.XQuery())
    End Sub

    <Fact>
    Public Sub FillTypedOrderXML1BuildsDocumentsInCode()
        Check("chkOrderXML1Schema", True)
        ' With the schema box checked, this program is expected to build the documents in code and
        ' send them as UPDATE statements, with dates in xs:dateTime form.
        Click("btnFillOrderXML1")
        Assert.Equal("16", Text("txtRows"))
        Assert.StartsWith("UPDATE Orders SET OrderXML1 = N'<?xml", Text("txtOrderSQL"))
        Assert.Contains("<OrderDate>1997-11-19T", Text("txtOrdersXQResult"))
        Assert.DoesNotContain("XML Validation", Text("txtOrdersXQResult"))
    End Sub

    <Fact>
    Public Sub ReloadChecksTheSchemaBoxOfTheCollectionThatExists()
        Check("chkOrderXML1Schema", True)
        frm.Close()
        ' Opened with DropOrdersXMLOnStart off, so the columns and the schema collection from the
        ' check above survive the reload. The program is expected to read back which collection
        ' exists.
        frm = Open(New XQueryTestFebCTP.XQuery(), 11533, False)
        Assert.True(Ctl(Of CheckBox)("chkOrderXML1Schema").Checked)
        Assert.False(Ctl(Of CheckBox)("chkOrderXML2Schema").Checked)
    End Sub

    <Fact>
    Public Sub NullXmlRowsShowAnErrorNotAResult()
        Click("btnFillOrderXML1")
        Ctl(Of RadioButton)("rbXQueryClear").Checked = True
        ' OrderXML2 was never filled, so every row holds NULL there.
        Ctl(Of TextBox)("txtOrderSQL").Text = "SELECT OrderXML2 FROM Orders"
        ' The offer to fill the empty OrderXML2 column is closed, not taken
        Click("btnExecuteOrders")
        ' Exactly one message box, the offer to fill the column, is expected and closed. The
        ' result box then shows an error text rather than documents.
        Assert.Single(alMessages)
        Assert.DoesNotContain("<SalesOrders", Text("txtOrdersXQResult"))
        Assert.NotEqual("", Text("txtOrdersXQResult"))
    End Sub

End Class
