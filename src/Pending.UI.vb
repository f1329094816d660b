' PENDING: routines not yet written (group UI). Each is moved out of here as it is written for real.
Public Module PendingUI
    Public Function WfMessageBox(ByVal prompt As String, ByVal buttons As MsgBoxStyle, ByVal title As String) As MsgBoxResult
        Throw New NotImplementedException("WfMessageBox")
    End Function
    Public Sub setCtrl(ByVal ctrl As Control, ByVal ctrlTop As Integer, ByVal ctrlLeft As Integer, ByVal ctrlWidth As Integer, ByVal ctrlHeight As Integer, ByVal ctrlText As String, ByVal toolTipText As String, ByVal mode As Integer)
        Throw New NotImplementedException("setCtrl")
    End Sub
    Public Function showHelp(ByVal helpIdx As Integer, ByVal title As String, ByVal message As String, ByVal buttons As MsgBoxStyle, ByVal helpUrl As String) As Integer
        Throw New NotImplementedException("showHelp")
    End Function
    Public Sub showBusForm(ByVal dialogName As String)
        Throw New NotImplementedException("showBusForm")
    End Sub
    Public Function alertException(ByVal whereText As String, ByVal exceptionText As String) As Integer
        Throw New NotImplementedException("alertException")
    End Function
    Public Sub refreshProgressBar(ByVal percent As Integer, ByVal caption As String)
        Throw New NotImplementedException("refreshProgressBar")
    End Sub
    Public Function getLanguages() As Boolean
        Throw New NotImplementedException("getLanguages")
    End Function
    Public Sub showFilterTest(ByVal dialogName As String)
        Throw New NotImplementedException("showFilterTest")
    End Sub
    Public Sub langResources(ByVal langCode As String, ByRef stopWords As String, ByRef abbreviations As String)
        Throw New NotImplementedException("langResources")
    End Sub
    Public Sub openSettingsDialog()
        Throw New NotImplementedException("openSettingsDialog")
    End Sub
    Public Sub resetControls(ByVal theForm As Form)
        Throw New NotImplementedException("resetControls")
    End Sub
    Public Sub setGridColorsAndFont(ByVal theGrid As DataGridView)
        Throw New NotImplementedException("setGridColorsAndFont")
    End Sub
    Public Sub selectTextBox(ByVal theBox As TextBox, ByVal caretAtEnd As Boolean)
        Throw New NotImplementedException("selectTextBox")
    End Sub
    Public Sub positionObject(ByVal theControl As Control, ByVal boxWidth As Integer, ByVal boxHeight As Integer)
        Throw New NotImplementedException("positionObject")
    End Sub
    Public Sub showTMcompanion(ByVal dialogName As String)
        Throw New NotImplementedException("showTMcompanion")
    End Sub
    Public Sub getTextLeftOfCaret()
        Throw New NotImplementedException("getTextLeftOfCaret")
    End Sub
    Public Sub myMessageBox(ByVal theForm As Form, ByVal theLabel As Label, ByVal btn1 As Button, ByVal btn2 As Button, ByVal btn3 As Button, ByVal text1 As String, ByVal text2 As String, ByVal text3 As String, ByVal keepFormLayout As Boolean)
        Throw New NotImplementedException("myMessageBox")
    End Sub
    Public Function reZoom(ByVal pixels As Integer) As Integer
        Throw New NotImplementedException("reZoom")
    End Function
End Module
