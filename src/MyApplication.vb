Namespace My
    ' The start: Solnorix is the main form, shown as the VB default instance.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.PlusTools.Solnorix
        End Sub
    End Class
End Namespace
