Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Creates the program's forms so that plug-ins can extend or replace them. The plug-ins are the
''' DLLs in the program's folder whose assembly carries PlugInAttribute; other DLLs are passed over.
''' </summary>
Public NotInheritable Class FormExtenderManager

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the plug-in's replacement for formType where one exists. Otherwise it creates
    ''' formType and hands the new form to each plug-in class that extends it.
    ''' </summary>
    Public Shared Function CreateForm(ByVal formType As Type) As Form
        Dim alExtenders As New ArrayList
        For Each asmPlugIn As [Assembly] In GetPlugIns()
            For Each typExtender As Type In asmPlugIn.GetTypes()
                For Each attr As FormExtenderAttribute In _
                    typExtender.GetCustomAttributes(GetType(FormExtenderAttribute), False)
                    If attr.FormName = formType.FullName Then
                        If attr.Replace Then Return CType(Activator.CreateInstance(typExtender), Form)
                        alExtenders.Add(typExtender)
                    End If
                Next
            Next
        Next

        Dim frm As Form = CType(Activator.CreateInstance(formType), Form)
        For Each typExtender As Type In alExtenders
            Activator.CreateInstance(typExtender, frm)
        Next
        Return frm
    End Function

    Private Shared Function GetPlugIns() As ArrayList
        Dim alPlugIns As New ArrayList
        For Each strFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            Dim asmFile As [Assembly]
            Try
                asmFile = [Assembly].LoadFrom(strFile)
            Catch ex As BadImageFormatException
                ' Not a .NET assembly
                Continue For
            End Try
            If asmFile.IsDefined(GetType(PlugInAttribute), False) Then alPlugIns.Add(asmFile)
        Next
        Return alPlugIns
    End Function

End Class
