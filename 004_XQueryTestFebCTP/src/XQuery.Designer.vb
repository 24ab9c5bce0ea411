<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class XQuery
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.txtRows = New System.Windows.Forms.TextBox
        Me.lblRows = New System.Windows.Forms.Label
        Me.lblRowsPerSec = New System.Windows.Forms.Label
        Me.txtRowsPerSec = New System.Windows.Forms.TextBox
        Me.txtTime = New System.Windows.Forms.TextBox
        Me.lblTime = New System.Windows.Forms.Label
        Me.gbOrdersXML1Indexes = New System.Windows.Forms.GroupBox
        Me.chkOrderXML1IndexProp = New System.Windows.Forms.CheckBox
        Me.chkOrderXML1IndexValue = New System.Windows.Forms.CheckBox
        Me.chkOrderXML1IndexPath = New System.Windows.Forms.CheckBox
        Me.chkOrderXML2Index = New System.Windows.Forms.CheckBox
        Me.chkOrderXML2Schema = New System.Windows.Forms.CheckBox
        Me.chkOrderXML1Index = New System.Windows.Forms.CheckBox
        Me.chkOrderXML1Schema = New System.Windows.Forms.CheckBox
        Me.txtOrdersXQResult = New System.Windows.Forms.TextBox
        Me.txtOrderSQL = New System.Windows.Forms.TextBox
        Me.btnFillOrderXML2 = New System.Windows.Forms.Button
        Me.btnFillOrderXML1 = New System.Windows.Forms.Button
        Me.gbOrdersXML2Indexes = New System.Windows.Forms.GroupBox
        Me.chkOrderXML2IndexProp = New System.Windows.Forms.CheckBox
        Me.chkOrderXML2IndexValue = New System.Windows.Forms.CheckBox
        Me.chkOrderXML2IndexPath = New System.Windows.Forms.CheckBox
        Me.btnExecuteOrders = New System.Windows.Forms.Button
        Me.pbFillColumn = New System.Windows.Forms.ProgressBar
        Me.chkBytes = New System.Windows.Forms.CheckBox
        Me.gbDemoXQuery = New System.Windows.Forms.GroupBox
        Me.rbXQueryClear = New System.Windows.Forms.RadioButton
        Me.rbXQuery3 = New System.Windows.Forms.RadioButton
        Me.rbXQuery2 = New System.Windows.Forms.RadioButton
        Me.rbXQuery1 = New System.Windows.Forms.RadioButton
        Me.ttXQuery = New System.Windows.Forms.ToolTip(Me.components)
        Me.gbOrdersXML1Indexes.SuspendLayout()
        Me.gbOrdersXML2Indexes.SuspendLayout()
        Me.gbDemoXQuery.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtRows
        '
        Me.txtRows.Location = New System.Drawing.Point(410, 442)
        Me.txtRows.Margin = New System.Windows.Forms.Padding(1, 3, 2, 3)
        Me.txtRows.Name = "txtRows"
        Me.txtRows.Size = New System.Drawing.Size(49, 20)
        Me.txtRows.TabIndex = 15
        Me.txtRows.TabStop = False
        Me.txtRows.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblRows
        '
        Me.lblRows.Location = New System.Drawing.Point(357, 445)
        Me.lblRows.Margin = New System.Windows.Forms.Padding(3, 3, 1, 3)
        Me.lblRows.Name = "lblRows"
        Me.lblRows.Size = New System.Drawing.Size(51, 14)
        Me.lblRows.TabIndex = 16
        Me.lblRows.Text = "Rows:"
        Me.lblRows.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblRowsPerSec
        '
        Me.lblRowsPerSec.Location = New System.Drawing.Point(547, 446)
        Me.lblRowsPerSec.Margin = New System.Windows.Forms.Padding(1, 3, 1, 3)
        Me.lblRowsPerSec.Name = "lblRowsPerSec"
        Me.lblRowsPerSec.Size = New System.Drawing.Size(65, 14)
        Me.lblRowsPerSec.TabIndex = 14
        Me.lblRowsPerSec.Text = "Rows/Sec: "
        Me.lblRowsPerSec.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtRowsPerSec
        '
        Me.txtRowsPerSec.Location = New System.Drawing.Point(616, 441)
        Me.txtRowsPerSec.Margin = New System.Windows.Forms.Padding(1, 3, 3, 3)
        Me.txtRowsPerSec.Name = "txtRowsPerSec"
        Me.txtRowsPerSec.Size = New System.Drawing.Size(49, 20)
        Me.txtRowsPerSec.TabIndex = 12
        Me.txtRowsPerSec.TabStop = False
        Me.txtRowsPerSec.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtTime
        '
        Me.txtTime.Location = New System.Drawing.Point(496, 441)
        Me.txtTime.Margin = New System.Windows.Forms.Padding(3, 3, 1, 3)
        Me.txtTime.Name = "txtTime"
        Me.txtTime.Size = New System.Drawing.Size(49, 20)
        Me.txtTime.TabIndex = 11
        Me.txtTime.TabStop = False
        Me.txtTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblTime
        '
        Me.lblTime.AutoSize = True
        Me.lblTime.Location = New System.Drawing.Point(464, 445)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(33, 14)
        Me.lblTime.TabIndex = 13
        Me.lblTime.Text = "Time:"
        '
        'gbOrdersXML1Indexes
        '
        Me.gbOrdersXML1Indexes.Controls.Add(Me.chkOrderXML1IndexProp)
        Me.gbOrdersXML1Indexes.Controls.Add(Me.chkOrderXML1IndexValue)
        Me.gbOrdersXML1Indexes.Controls.Add(Me.chkOrderXML1IndexPath)
        Me.gbOrdersXML1Indexes.Location = New System.Drawing.Point(14, 218)
        Me.gbOrdersXML1Indexes.Name = "gbOrdersXML1Indexes"
        Me.gbOrdersXML1Indexes.Size = New System.Drawing.Size(232, 44)
        Me.gbOrdersXML1Indexes.TabIndex = 20
        Me.gbOrdersXML1Indexes.TabStop = False
        Me.gbOrdersXML1Indexes.Text = "Secondary OrderXML1 Indexes"
        '
        'chkOrderXML1IndexProp
        '
        Me.chkOrderXML1IndexProp.AutoSize = True
        Me.chkOrderXML1IndexProp.Location = New System.Drawing.Point(145, 22)
        Me.chkOrderXML1IndexProp.Name = "chkOrderXML1IndexProp"
        Me.chkOrderXML1IndexProp.Size = New System.Drawing.Size(81, 17)
        Me.chkOrderXML1IndexProp.TabIndex = 3
        Me.chkOrderXML1IndexProp.Text = "PROPERTY"
        '
        'chkOrderXML1IndexValue
        '
        Me.chkOrderXML1IndexValue.AutoSize = True
        Me.chkOrderXML1IndexValue.Location = New System.Drawing.Point(73, 21)
        Me.chkOrderXML1IndexValue.Name = "chkOrderXML1IndexValue"
        Me.chkOrderXML1IndexValue.Size = New System.Drawing.Size(57, 17)
        Me.chkOrderXML1IndexValue.TabIndex = 2
        Me.chkOrderXML1IndexValue.Text = "VALUE"
        '
        'chkOrderXML1IndexPath
        '
        Me.chkOrderXML1IndexPath.AutoSize = True
        Me.chkOrderXML1IndexPath.Location = New System.Drawing.Point(7, 20)
        Me.chkOrderXML1IndexPath.Name = "chkOrderXML1IndexPath"
        Me.chkOrderXML1IndexPath.Size = New System.Drawing.Size(51, 17)
        Me.chkOrderXML1IndexPath.TabIndex = 1
        Me.chkOrderXML1IndexPath.Text = "PATH"
        '
        'chkOrderXML2Index
        '
        Me.chkOrderXML2Index.AutoSize = True
        Me.chkOrderXML2Index.Location = New System.Drawing.Point(453, 191)
        Me.chkOrderXML2Index.Name = "chkOrderXML2Index"
        Me.chkOrderXML2Index.Size = New System.Drawing.Size(48, 17)
        Me.chkOrderXML2Index.TabIndex = 23
        Me.chkOrderXML2Index.Text = "Index"
        '
        'chkOrderXML2Schema
        '
        Me.chkOrderXML2Schema.AutoSize = True
        Me.chkOrderXML2Schema.Location = New System.Drawing.Point(385, 191)
        Me.chkOrderXML2Schema.Name = "chkOrderXML2Schema"
        Me.chkOrderXML2Schema.Size = New System.Drawing.Size(61, 17)
        Me.chkOrderXML2Schema.TabIndex = 22
        Me.chkOrderXML2Schema.Text = "Schema"
        Me.ttXQuery.SetToolTip(Me.chkOrderXML2Schema, "Toggles SalesOrder XmlSchemaCollection")
        '
        'chkOrderXML1Index
        '
        Me.chkOrderXML1Index.AutoSize = True
        Me.chkOrderXML1Index.Location = New System.Drawing.Point(201, 191)
        Me.chkOrderXML1Index.Name = "chkOrderXML1Index"
        Me.chkOrderXML1Index.Size = New System.Drawing.Size(48, 17)
        Me.chkOrderXML1Index.TabIndex = 19
        Me.chkOrderXML1Index.Text = "Index"
        '
        'chkOrderXML1Schema
        '
        Me.chkOrderXML1Schema.AutoSize = True
        Me.chkOrderXML1Schema.Location = New System.Drawing.Point(133, 191)
        Me.chkOrderXML1Schema.Name = "chkOrderXML1Schema"
        Me.chkOrderXML1Schema.Size = New System.Drawing.Size(61, 17)
        Me.chkOrderXML1Schema.TabIndex = 18
        Me.chkOrderXML1Schema.Text = "Schema"
        Me.ttXQuery.SetToolTip(Me.chkOrderXML1Schema, "Toggles Order XmlSchemaCollection")
        '
        'txtOrdersXQResult
        '
        Me.txtOrdersXQResult.AcceptsReturn = True
        Me.txtOrdersXQResult.AutoSize = False
        Me.txtOrdersXQResult.Font = New System.Drawing.Font("Lucida Console", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtOrdersXQResult.Location = New System.Drawing.Point(14, 269)
        Me.txtOrdersXQResult.Multiline = True
        Me.txtOrdersXQResult.Name = "txtOrdersXQResult"
        Me.txtOrdersXQResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtOrdersXQResult.Size = New System.Drawing.Size(651, 165)
        Me.txtOrdersXQResult.TabIndex = 26
        Me.txtOrdersXQResult.TabStop = False
        '
        'txtOrderSQL
        '
        Me.txtOrderSQL.AutoSize = False
        Me.txtOrderSQL.Font = New System.Drawing.Font("Lucida Console", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtOrderSQL.Location = New System.Drawing.Point(14, 13)
        Me.txtOrderSQL.Multiline = True
        Me.txtOrderSQL.Name = "txtOrderSQL"
        Me.txtOrderSQL.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtOrderSQL.Size = New System.Drawing.Size(651, 165)
        Me.txtOrderSQL.TabIndex = 25
        Me.txtOrderSQL.TabStop = False
        '
        'btnFillOrderXML2
        '
        Me.btnFillOrderXML2.Location = New System.Drawing.Point(263, 188)
        Me.btnFillOrderXML2.Name = "btnFillOrderXML2"
        Me.btnFillOrderXML2.Size = New System.Drawing.Size(113, 23)
        Me.btnFillOrderXML2.TabIndex = 21
        Me.btnFillOrderXML2.Text = "Fill OrderXML2"
        Me.ttXQuery.SetToolTip(Me.btnFillOrderXML2, "Click to fill the OrderXML2 column with SalesOrder instances")
        '
        'btnFillOrderXML1
        '
        Me.btnFillOrderXML1.Location = New System.Drawing.Point(13, 188)
        Me.btnFillOrderXML1.Name = "btnFillOrderXML1"
        Me.btnFillOrderXML1.Size = New System.Drawing.Size(113, 23)
        Me.btnFillOrderXML1.TabIndex = 17
        Me.btnFillOrderXML1.Text = "Fill OrderXML1"
        Me.ttXQuery.SetToolTip(Me.btnFillOrderXML1, "Click to fill the OrderXML1 column with Order instances")
        '
        'gbOrdersXML2Indexes
        '
        Me.gbOrdersXML2Indexes.Controls.Add(Me.chkOrderXML2IndexProp)
        Me.gbOrdersXML2Indexes.Controls.Add(Me.chkOrderXML2IndexValue)
        Me.gbOrdersXML2Indexes.Controls.Add(Me.chkOrderXML2IndexPath)
        Me.gbOrdersXML2Indexes.Location = New System.Drawing.Point(263, 218)
        Me.gbOrdersXML2Indexes.Name = "gbOrdersXML2Indexes"
        Me.gbOrdersXML2Indexes.Size = New System.Drawing.Size(234, 44)
        Me.gbOrdersXML2Indexes.TabIndex = 24
        Me.gbOrdersXML2Indexes.TabStop = False
        Me.gbOrdersXML2Indexes.Text = "Secondary OrderXML2 Indexes"
        '
        'chkOrderXML2IndexProp
        '
        Me.chkOrderXML2IndexProp.AutoSize = True
        Me.chkOrderXML2IndexProp.Location = New System.Drawing.Point(137, 21)
        Me.chkOrderXML2IndexProp.Name = "chkOrderXML2IndexProp"
        Me.chkOrderXML2IndexProp.Size = New System.Drawing.Size(81, 17)
        Me.chkOrderXML2IndexProp.TabIndex = 3
        Me.chkOrderXML2IndexProp.Text = "PROPERTY"
        '
        'chkOrderXML2IndexValue
        '
        Me.chkOrderXML2IndexValue.AutoSize = True
        Me.chkOrderXML2IndexValue.Location = New System.Drawing.Point(73, 22)
        Me.chkOrderXML2IndexValue.Name = "chkOrderXML2IndexValue"
        Me.chkOrderXML2IndexValue.Size = New System.Drawing.Size(57, 17)
        Me.chkOrderXML2IndexValue.TabIndex = 2
        Me.chkOrderXML2IndexValue.Text = "VALUE"
        '
        'chkOrderXML2IndexPath
        '
        Me.chkOrderXML2IndexPath.AutoSize = True
        Me.chkOrderXML2IndexPath.Location = New System.Drawing.Point(7, 21)
        Me.chkOrderXML2IndexPath.Name = "chkOrderXML2IndexPath"
        Me.chkOrderXML2IndexPath.Size = New System.Drawing.Size(51, 17)
        Me.chkOrderXML2IndexPath.TabIndex = 1
        Me.chkOrderXML2IndexPath.Text = "PATH"
        '
        'btnExecuteOrders
        '
        Me.btnExecuteOrders.Enabled = False
        Me.btnExecuteOrders.Location = New System.Drawing.Point(513, 188)
        Me.btnExecuteOrders.Name = "btnExecuteOrders"
        Me.btnExecuteOrders.Size = New System.Drawing.Size(152, 23)
        Me.btnExecuteOrders.TabIndex = 28
        Me.btnExecuteOrders.Text = "E&xecute XQuery Expression"
        Me.ttXQuery.SetToolTip(Me.btnExecuteOrders, "Select a sample query or Clear to enable")
        '
        'pbFillColumn
        '
        Me.pbFillColumn.Location = New System.Drawing.Point(14, 441)
        Me.pbFillColumn.Name = "pbFillColumn"
        Me.pbFillColumn.Size = New System.Drawing.Size(265, 23)
        Me.pbFillColumn.TabIndex = 29
        '
        'chkBytes
        '
        Me.chkBytes.AutoSize = True
        Me.chkBytes.Location = New System.Drawing.Point(305, 444)
        Me.chkBytes.Name = "chkBytes"
        Me.chkBytes.Size = New System.Drawing.Size(56, 17)
        Me.chkBytes.TabIndex = 51
        Me.chkBytes.Text = "KChars"
        '
        'gbDemoXQuery
        '
        Me.gbDemoXQuery.Controls.Add(Me.rbXQueryClear)
        Me.gbDemoXQuery.Controls.Add(Me.rbXQuery3)
        Me.gbDemoXQuery.Controls.Add(Me.rbXQuery2)
        Me.gbDemoXQuery.Controls.Add(Me.rbXQuery1)
        Me.gbDemoXQuery.Location = New System.Drawing.Point(513, 218)
        Me.gbDemoXQuery.Name = "gbDemoXQuery"
        Me.gbDemoXQuery.Size = New System.Drawing.Size(152, 44)
        Me.gbDemoXQuery.TabIndex = 52
        Me.gbDemoXQuery.TabStop = False
        Me.gbDemoXQuery.Text = "Sample XQuery Expressions"
        '
        'rbXQueryClear
        '
        Me.rbXQueryClear.AutoSize = True
        Me.rbXQueryClear.Location = New System.Drawing.Point(103, 20)
        Me.rbXQueryClear.Name = "rbXQueryClear"
        Me.rbXQueryClear.Size = New System.Drawing.Size(45, 17)
        Me.rbXQueryClear.TabIndex = 3
        Me.rbXQueryClear.Text = "Clear"
        '
        'rbXQuery3
        '
        Me.rbXQuery3.AutoSize = True
        Me.rbXQuery3.Location = New System.Drawing.Point(72, 20)
        Me.rbXQuery3.Name = "rbXQuery3"
        Me.rbXQuery3.Size = New System.Drawing.Size(27, 17)
        Me.rbXQuery3.TabIndex = 2
        Me.rbXQuery3.Text = "3"
        '
        'rbXQuery2
        '
        Me.rbXQuery2.AutoSize = True
        Me.rbXQuery2.Location = New System.Drawing.Point(41, 21)
        Me.rbXQuery2.Name = "rbXQuery2"
        Me.rbXQuery2.Size = New System.Drawing.Size(27, 17)
        Me.rbXQuery2.TabIndex = 1
        Me.rbXQuery2.Text = "2"
        '
        'rbXQuery1
        '
        Me.rbXQuery1.AutoSize = True
        Me.rbXQuery1.Location = New System.Drawing.Point(7, 21)
        Me.rbXQuery1.Name = "rbXQuery1"
        Me.rbXQuery1.Size = New System.Drawing.Size(27, 17)
        Me.rbXQuery1.TabIndex = 0
        Me.rbXQuery1.Text = "1"
        '
        'XQuery
        '
        Me.ClientSize = New System.Drawing.Size(679, 471)
        Me.Controls.Add(Me.gbDemoXQuery)
        Me.Controls.Add(Me.chkBytes)
        Me.Controls.Add(Me.pbFillColumn)
        Me.Controls.Add(Me.btnExecuteOrders)
        Me.Controls.Add(Me.gbOrdersXML1Indexes)
        Me.Controls.Add(Me.chkOrderXML2Index)
        Me.Controls.Add(Me.chkOrderXML2Schema)
        Me.Controls.Add(Me.chkOrderXML1Index)
        Me.Controls.Add(Me.chkOrderXML1Schema)
        Me.Controls.Add(Me.txtOrdersXQResult)
        Me.Controls.Add(Me.txtOrderSQL)
        Me.Controls.Add(Me.btnFillOrderXML2)
        Me.Controls.Add(Me.btnFillOrderXML1)
        Me.Controls.Add(Me.gbOrdersXML2Indexes)
        Me.Controls.Add(Me.txtRows)
        Me.Controls.Add(Me.lblRows)
        Me.Controls.Add(Me.lblRowsPerSec)
        Me.Controls.Add(Me.txtRowsPerSec)
        Me.Controls.Add(Me.txtTime)
        Me.Controls.Add(Me.lblTime)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "XQuery"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SQL Server 2005/SQL Express Native xml Data Type and XQuery Demonstration Proje" & _
            "ct"
        Me.gbOrdersXML1Indexes.ResumeLayout(False)
        Me.gbOrdersXML1Indexes.PerformLayout()
        Me.gbOrdersXML2Indexes.ResumeLayout(False)
        Me.gbOrdersXML2Indexes.PerformLayout()
        Me.gbDemoXQuery.ResumeLayout(False)
        Me.gbDemoXQuery.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtRows As System.Windows.Forms.TextBox
    Friend WithEvents lblRows As System.Windows.Forms.Label
    Friend WithEvents lblRowsPerSec As System.Windows.Forms.Label
    Friend WithEvents txtRowsPerSec As System.Windows.Forms.TextBox
    Friend WithEvents txtTime As System.Windows.Forms.TextBox
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents gbOrdersXML1Indexes As System.Windows.Forms.GroupBox
    Friend WithEvents chkOrderXML1IndexProp As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrderXML1IndexValue As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrderXML1IndexPath As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrderXML2Index As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrderXML2Schema As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrderXML1Index As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrderXML1Schema As System.Windows.Forms.CheckBox
    Friend WithEvents txtOrdersXQResult As System.Windows.Forms.TextBox
    Friend WithEvents txtOrderSQL As System.Windows.Forms.TextBox
    Friend WithEvents btnFillOrderXML2 As System.Windows.Forms.Button
    Friend WithEvents btnFillOrderXML1 As System.Windows.Forms.Button
    Friend WithEvents gbOrdersXML2Indexes As System.Windows.Forms.GroupBox
    Friend WithEvents chkOrderXML2IndexProp As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrderXML2IndexValue As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrderXML2IndexPath As System.Windows.Forms.CheckBox
    Friend WithEvents btnExecuteOrders As System.Windows.Forms.Button
    Friend WithEvents pbFillColumn As System.Windows.Forms.ProgressBar
    Friend WithEvents chkBytes As System.Windows.Forms.CheckBox
    Friend WithEvents gbDemoXQuery As System.Windows.Forms.GroupBox
    Friend WithEvents rbXQuery1 As System.Windows.Forms.RadioButton
    Friend WithEvents rbXQueryClear As System.Windows.Forms.RadioButton
    Friend WithEvents rbXQuery3 As System.Windows.Forms.RadioButton
    Friend WithEvents rbXQuery2 As System.Windows.Forms.RadioButton
    Friend WithEvents ttXQuery As System.Windows.Forms.ToolTip

End Class
