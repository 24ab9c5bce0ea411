Imports ExtensibilityLib

<FormExtender("MainApp.Form2", True)> _
Public Class Form2_Replacement

    ''' <summary>
    ''' InitializeComponent must run before any code that touches Label1.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

End Class
