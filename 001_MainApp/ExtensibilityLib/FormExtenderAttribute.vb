''' <summary>
''' Marks a plug-in class as an extension of the form whose full type name it gives. The class's
''' constructor takes the new form. With blnReplace True, the class is a form that is created
''' instead of that form.
''' </summary>
<AttributeUsage(AttributeTargets.Class)> _
Public NotInheritable Class FormExtenderAttribute
    Inherits Attribute

    Private ReadOnly strFormName As String
    Private ReadOnly blnReplace As Boolean

    Public Sub New(ByVal formName As String, Optional ByVal replace As Boolean = False)
        strFormName = formName
        blnReplace = replace
    End Sub

    Public ReadOnly Property FormName() As String
        Get
            Return strFormName
        End Get
    End Property

    Public ReadOnly Property Replace() As Boolean
        Get
            Return blnReplace
        End Get
    End Property
End Class
