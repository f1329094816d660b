' PENDING: routines not yet written (group TranslationForm). Each is moved out of here as it is written for real.
Partial Public Class Solnorix
    Public Sub setCatMinimalMT()
        Throw New NotImplementedException("setCatMinimalMT")
    End Sub
    Public Sub WebBrowserTarget_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        Throw New NotImplementedException("WebBrowserTarget_PreviewKeyDown")
    End Sub
    Public Sub WebBrowserSource_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        Throw New NotImplementedException("WebBrowserSource_PreviewKeyDown")
    End Sub
    Public Sub WebBrowserTarget_MouseUp(sender As Object, e As HtmlElementEventArgs)
        Throw New NotImplementedException("WebBrowserTarget_MouseUp")
    End Sub
    Public Sub removeWebBrowserHandlers(ByVal whichOne As String)
        Throw New NotImplementedException("removeWebBrowserHandlers")
    End Sub
    Public Function getSelectedCellRowIndex(ByVal theGrid As DataGridView) As Integer
        Throw New NotImplementedException("getSelectedCellRowIndex")
    End Function
End Class
