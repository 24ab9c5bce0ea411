''' <summary>
''' Marks an assembly as a plug-in. FormExtenderManager looks for form extenders only in the
''' assemblies beside the program that carry this attribute.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)> _
Public NotInheritable Class PlugInAttribute
    Inherits Attribute
End Class
