' PENDING: routines not yet written (group UI, Solnorix members).
Partial Public Class Solnorix
    Public Sub debuggingMessage(ByVal theText As String)
        Throw New NotImplementedException("debuggingMessage")
    End Sub
End Class

' PENDING: the general dialog, to be written (group UI).
Public Class busForm
    Inherits System.Windows.Forms.Form
    Friend WithEvents Label1 As New Label
    Friend WithEvents ProgressBar1 As New ProgressBar
End Class
