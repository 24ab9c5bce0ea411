''' <summary>
''' MainApp's own Form2, shown where no plug-in replaces it.
''' </summary>
Public Class Form2

End Class
