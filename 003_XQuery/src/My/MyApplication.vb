Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' A form class name used as a value gives its default instance.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.XQuery.XQuery
        End Sub
    End Class
End Namespace
