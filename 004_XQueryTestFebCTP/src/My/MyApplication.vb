' Sets up the Visual Basic application framework: the constructor fixes authentication,
' instancing, visual styles, settings saving and shutdown, then OnCreateMainForm names the XQuery
' form as main form.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports System

Namespace My

    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = false
            Me.EnableVisualStyles = true
            Me.SaveMySettingsOnExit = true
            ' The application exits when the main form closes, even if other forms remain open.
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.XQueryTestFebCTP.XQuery
        End Sub
    End Class
End Namespace
