Imports ExtensibilityLib

''' <summary>
''' The main window. Plug-ins extend it through FormExtenderManager; the spot at (200, 100) is kept
''' free for an extender's button.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Form2 is created through the manager, so a plug-in can replace it.
    ''' </summary>
    Private Sub btnForm2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnForm2.Click
        FormExtenderManager.CreateForm(GetType(Form2)).Show()
    End Sub

End Class
