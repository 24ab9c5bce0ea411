Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs MainApp's forms in an application domain of their own whose base folder is laid out like
''' the program's folder, with or without the plug-in beside MainApp.exe.
''' </summary>
Public Class PlugInHostTests

    Private Shared ReadOnly strBinDir As String = Path.GetDirectoryName(GetType(PlugInHostTests).Assembly.Location)

    Private Shared Function StartProgram(ByVal blnWithPlugIn As Boolean) As HostProbe
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "plugin-host-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        For Each strName As String In New String() {"MainApp.exe", "ExtensibilityLib.dll", "xunit.core.dll", "xunit.abstractions.dll"}
            File.Copy(Path.Combine(strBinDir, strName), Path.Combine(strFolder, strName))
        Next
        If blnWithPlugIn Then File.Copy(Path.Combine(strBinDir, "SamplePlugIn.dll"), Path.Combine(strFolder, "SamplePlugIn.dll"))
        ' An assembly with a form extender but without the PlugIn attribute, and a file that isn't an
        ' assembly at all
        File.Copy(GetType(HostProbe).Assembly.Location, Path.Combine(strFolder, "BackendTests.dll"))
        File.WriteAllText(Path.Combine(strFolder, "notes.dll"), "not an assembly")

        Dim setup As New AppDomainSetup
        setup.ApplicationBase = strFolder
        Dim domain As AppDomain = AppDomain.CreateDomain("MainApp", Nothing, setup)
        Return CType(domain.CreateInstanceAndUnwrap(GetType(HostProbe).Assembly.FullName, GetType(HostProbe).FullName), HostProbe)
    End Function

    <Fact>
    Public Sub StartShowsForm1()
        Dim probe As HostProbe = StartProgram(False)
        Assert.Equal("MainApp.Form1", probe.StartFormType())
    End Sub

    <Fact>
    Public Sub PlugInButtonShowsMessageBox()
        Dim probe As HostProbe = StartProgram(True)
        Assert.Contains("Do something!", probe.StartFormButtons())
        Assert.Equal("Message box from a form extender!", probe.ClickAndReadMessageBox("Do something!"))
    End Sub

    <Fact>
    Public Sub PlugInReplacesForm2()
        Assert.Equal("SamplePlugIn.Form2_Replacement", StartProgram(True).OpenForm2Type())
    End Sub

    <Fact>
    Public Sub WithoutPlugInFormsArePlain()
        Dim probe As HostProbe = StartProgram(False)
        Assert.Equal(New String() {"Open Form2"}, probe.StartFormButtons())
        Assert.Equal("MainApp.Form2", probe.OpenForm2Type())
    End Sub

End Class

''' <summary>
''' Lives in the program's application domain and does there what MainModule.Main does: creates
''' Form1 through FormExtenderManager.
''' </summary>
Public Class HostProbe
    Inherits MarshalByRefObject

    Private ReadOnly frmStart As Form = ExtensibilityLib.FormExtenderManager.CreateForm(GetType(MainApp.Form1))

    Public Function StartFormType() As String
        Return frmStart.GetType().FullName
    End Function

    Public Function StartFormButtons() As String()
        Dim alTexts As New List(Of String)
        For Each ctl As Control In frmStart.Controls
            If TypeOf ctl Is Button Then alTexts.Add(ctl.Text)
        Next
        Return alTexts.ToArray()
    End Function

    Public Function OpenForm2Type() As String
        frmStart.Show()
        FindButton("Open Form2").PerformClick()
        Dim strType As String = Application.OpenForms(Application.OpenForms.Count - 1).GetType().FullName
        frmStart.Close()
        Return strType
    End Function

    ''' <summary>
    ''' Clicks the button and returns the text of the message box that the click opens, then
    ''' closes the box.
    ''' </summary>
    Public Function ClickAndReadMessageBox(ByVal strButton As String) As String
        Dim strText As String = Nothing
        Dim tmrClose As New Timer
        tmrClose.Interval = 100
        AddHandler tmrClose.Tick, _
            Sub()
                For Each frm As Form In Application.OpenForms
                    If frm.GetType().Name <> "MessageBoxForm" Then Continue For
                    ' Mono's message box keeps its text in this field
                    strText = CStr(frm.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(frm))
                    tmrClose.Stop()
                    frm.Close()
                    Exit For
                Next
            End Sub
        frmStart.Show()
        tmrClose.Start()
        FindButton(strButton).PerformClick()
        frmStart.Close()
        Return strText
    End Function

    Private Function FindButton(ByVal strText As String) As Button
        For Each ctl As Control In frmStart.Controls
            If ctl.Text = strText Then Return CType(ctl, Button)
        Next
        Return Nothing
    End Function

End Class

''' <summary>
''' Would replace Form2, but its assembly isn't marked as a plug-in.
''' </summary>
<ExtensibilityLib.FormExtender("MainApp.Form2", True)>
Public Class UnmarkedForm2Replacement
    Inherits Form
End Class
