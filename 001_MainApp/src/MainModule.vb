Imports System.Windows.Forms
Imports ExtensibilityLib

Friend Module MainModule

	''' <summary>
	''' The main entry point for the application.
	''' </summary>
	<STAThread()> _
	Public Sub Main()
		' Created through the manager rather than New, so add-ins can extend it.
		Dim form As Form = FormExtenderManager.CreateForm(GetType(Form1))
		Application.Run(form)
	End Sub

End Module
