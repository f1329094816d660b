' PENDING: routines not yet written (group Paging). Each is moved out of here as it is written for real.
Public Module PendingPaging
    Public Function goGetOneTU() As Boolean
        Throw New NotImplementedException("goGetOneTU")
    End Function
    Public Sub moveBackInFileNbrOfLines(ByVal nbrLines As Integer)
        Throw New NotImplementedException("moveBackInFileNbrOfLines")
    End Sub
    Public Sub moveLinesBackInBlock(ByVal nbrLines As Integer, ByVal minPos As Integer)
        Throw New NotImplementedException("moveLinesBackInBlock")
    End Sub
    Public Function moveInBlockForward(ByVal nbrEntries As Integer) As Boolean
        Throw New NotImplementedException("moveInBlockForward")
    End Function
    Public Function thisIsTheLastBlock() As Boolean
        Throw New NotImplementedException("thisIsTheLastBlock")
    End Function
    Public Sub scrollSmallUp()
        Throw New NotImplementedException("scrollSmallUp")
    End Sub
    Public Sub scrollSmallDown()
        Throw New NotImplementedException("scrollSmallDown")
    End Sub
    Public Sub scrollLargeUp()
        Throw New NotImplementedException("scrollLargeUp")
    End Sub
    Public Sub scrollLargeDown()
        Throw New NotImplementedException("scrollLargeDown")
    End Sub
    Public Sub scrollToStart()
        Throw New NotImplementedException("scrollToStart")
    End Sub
    Public Sub scrollToEnd(ByVal keepSelection As Boolean)
        Throw New NotImplementedException("scrollToEnd")
    End Sub
    Public Sub selectLine()
        Throw New NotImplementedException("selectLine")
    End Sub
    Public Function findLineInSortedFile(ByVal lowerKey As String) As Long
        Throw New NotImplementedException("findLineInSortedFile")
    End Function
    Public Sub equalizeColumns(ByVal newWidth As Integer, ByVal colIndex As Integer)
        Throw New NotImplementedException("equalizeColumns")
    End Sub
    Public Sub minimalDisplay()
        Throw New NotImplementedException("minimalDisplay")
    End Sub
    Public Sub RefreshLenOfFile()
        Throw New NotImplementedException("RefreshLenOfFile")
    End Sub
    Public Sub saveBlockIfneeded(ByVal forceSave As Boolean)
        Throw New NotImplementedException("saveBlockIfneeded")
    End Sub
    Public Sub countReorganizeTabs()
        Throw New NotImplementedException("countReorganizeTabs")
    End Sub
    Public Sub pushFileVariables(ByVal toSlot As Integer, ByVal withBlock As Boolean)
        Throw New NotImplementedException("pushFileVariables")
    End Sub
    Public Sub popFileVariables(ByVal fromSlot As Integer, ByVal withBlock As Boolean)
        Throw New NotImplementedException("popFileVariables")
    End Sub
    Public Sub afterEditEntry(ByVal fromCatEditor As Boolean)
        Throw New NotImplementedException("afterEditEntry")
    End Sub
    Public Function insertFieldIntoTU(ByVal fieldIdx As Integer) As String
        Throw New NotImplementedException("insertFieldIntoTU")
    End Function
    Public Sub setupRegex()
        Throw New NotImplementedException("setupRegex")
    End Sub
    Public Sub explainFilter()
        Throw New NotImplementedException("explainFilter")
    End Sub
    Public Function isSuspiciousTU(ByVal theTU As String, ByRef msg As String, ByRef msgSuffix As String) As Boolean
        Throw New NotImplementedException("isSuspiciousTU")
    End Function
    Public Sub segmentSignature()
        Throw New NotImplementedException("segmentSignature")
    End Sub
    Public Sub sortRedundants()
        Throw New NotImplementedException("sortRedundants")
    End Sub
    Public Sub anonymize(ByRef theText As String)
        Throw New NotImplementedException("anonymize")
    End Sub
    Public Function askFixUnescaped() As Boolean
        Throw New NotImplementedException("askFixUnescaped")
    End Function
    Public Function foundFilter(ByRef theBlock As String, ByRef fromPos As Integer) As Boolean
        Throw New NotImplementedException("foundFilter")
    End Function
End Module
