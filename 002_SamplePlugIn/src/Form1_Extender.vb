Imports MainApp
Imports ExtensibilityLib

' In order for an extsenion class to be recognized as an extension to some
' form in the main application, it must be marked with the FormExtenderAttribute
' and contained in an assembly with the PlugInAttribute, described in
' AssemblyInfo.vb.

<FormExtender("MainApp.Form1")> _
Public Class Form1_Extender
    Public Sub New(ByVal frm As Form1)
        MyBase.New()

        ' Assigning the WithEvents field wires btnShow_Click to this button.
        btnShow = New Button
        btnShow.Text = "Do something!"
        btnShow.Size = New Size(100, 32)
        btnShow.Location = New Point(200, 100)
        ' Once added, the host form shows the button and disposes it with its other controls.
        frm.Controls.Add(btnShow)
    End Sub

    ' Any event handlers from an extension class are also loaded and
    ' GCed with the assembly containing the class.

    Private WithEvents btnShow As Button
    Private Sub btnShow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnShow.Click
        MsgBox("Message box from a form extender!")
    End Sub
End Class
