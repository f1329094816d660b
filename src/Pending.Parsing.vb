' PENDING: routines not yet written (group Parsing). Each is moved out of here as it is written for real.
Public Module PendingParsing
    Public Function safeIntVal(ByVal theText As String) As Integer
        Throw New NotImplementedException("safeIntVal")
    End Function
    Public Function safeVal(ByVal theText As String) As Long
        Throw New NotImplementedException("safeVal")
    End Function
    Public Function removeWFCTags(ByVal theText As String) As String
        Throw New NotImplementedException("removeWFCTags")
    End Function
    Public Function lineStatusAndSplit(ByVal theLine As String, ByVal splitIt As Boolean) As Integer
        Throw New NotImplementedException("lineStatusAndSplit")
    End Function
    Public Sub simpleSplitAnyLineToFields(ByVal theLine As String)
        Throw New NotImplementedException("simpleSplitAnyLineToFields")
    End Sub
    Public Function instrTag(ByVal startPos As Integer, ByVal theText As String, ByVal tagName As String, Optional ByVal compare As CompareMethod = CompareMethod.Binary) As Integer
        Throw New NotImplementedException("instrTag")
    End Function
    Public Function instrRevTag(ByVal theText As String, ByVal tagName As String, ByVal startPos As Integer) As Integer
        Throw New NotImplementedException("instrRevTag")
    End Function
    Public Function instrWholeWord(ByVal theText As String, ByVal theWord As String, Optional ByVal compare As CompareMethod = CompareMethod.Binary) As Integer
        Throw New NotImplementedException("instrWholeWord")
    End Function
    Public Function posStartTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        Throw New NotImplementedException("posStartTag")
    End Function
    Public Function posEndTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        Throw New NotImplementedException("posEndTag")
    End Function
    Public Function posRevStartTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        Throw New NotImplementedException("posRevStartTag")
    End Function
    Public Function posRevEndTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        Throw New NotImplementedException("posRevEndTag")
    End Function
    Public Function grabTag(ByVal theText As String, ByVal tagName As String, ByRef foundPos As Integer, ByVal startPos As Integer, Optional ByVal compare As CompareMethod = CompareMethod.Binary) As String
        Throw New NotImplementedException("grabTag")
    End Function
    Public Function grabPairedTag(ByVal theText As String, ByVal tagName As String, ByRef foundPos As Integer, ByVal startPos As Integer, Optional ByVal ignoreCase As Boolean = False) As String
        Throw New NotImplementedException("grabPairedTag")
    End Function
    Public Function grabTagWithAttribute(ByVal theText As String, ByVal tagName As String, ByVal attribute As String, ByVal ignoreCase As Boolean, ByVal startPos As Integer) As String
        Throw New NotImplementedException("grabTagWithAttribute")
    End Function
    Public Function getWholeTagHTML(ByVal sourceHtml As String, ByVal tagNumber As Integer) As String
        Throw New NotImplementedException("getWholeTagHTML")
    End Function
    Public Function removePlusToolsTags(ByVal theSeg As String, Optional ByVal keepSpace As Boolean = False) As String
        Throw New NotImplementedException("removePlusToolsTags")
    End Function
    Public Sub DeleteTagsFromString(ByRef theText As String, ByVal tagKinds As String)
        Throw New NotImplementedException("DeleteTagsFromString")
    End Sub
    Public Sub noWhiteSpaceInAround(ByRef strT As String)
        Throw New NotImplementedException("noWhiteSpaceInAround")
    End Sub
    Public Function encodeUnprintables(ByRef theText As String) As Boolean
        Throw New NotImplementedException("encodeUnprintables")
    End Function
    Public Function dateHasNumbers(ByVal theText As String) As Boolean
        Throw New NotImplementedException("dateHasNumbers")
    End Function
    Public Sub getTXTheaderDetails()
        Throw New NotImplementedException("getTXTheaderDetails")
    End Sub
    Public Function makeTXTheader() As String
        Throw New NotImplementedException("makeTXTheader")
    End Function
    Public Function makeTMXheader() As String
        Throw New NotImplementedException("makeTMXheader")
    End Function
    Public Function makeTBXheader() As String
        Throw New NotImplementedException("makeTBXheader")
    End Function
    Public Function makeTMXtuFromWFC(ByVal wfcEntry As String, ByVal asFileLine As Boolean, ByRef converted As Integer) As String
        Throw New NotImplementedException("makeTMXtuFromWFC")
    End Function
    Public Function makeTBXentry(ByVal wfcEntry As String, ByVal asFileLine As Boolean, ByRef converted As Integer) As String
        Throw New NotImplementedException("makeTBXentry")
    End Function
    Public Function splitTMXGetColsAndWfcTxt(ByVal theTU As String, ByRef converted As Integer) As String
        Throw New NotImplementedException("splitTMXGetColsAndWfcTxt")
    End Function
    Public Function splitTBXGetColsAndWfcTxt(ByVal theTU As String, ByRef converted As Integer) As String
        Throw New NotImplementedException("splitTBXGetColsAndWfcTxt")
    End Function
    Public Sub trimTU(ByRef theTU As String)
        Throw New NotImplementedException("trimTU")
    End Sub
    Public Sub convertXml2Text(ByRef theText As String, ByVal removeTags As Boolean)
        Throw New NotImplementedException("convertXml2Text")
    End Sub
    Public Function convertHTML2Text(ByVal theSeg As String) As String
        Throw New NotImplementedException("convertHTML2Text")
    End Function
    Public Sub convertJsonHTML(ByRef theText As String)
        Throw New NotImplementedException("convertJsonHTML")
    End Sub
    Public Function makeFileName(ByVal thePath As String) As String
        Throw New NotImplementedException("makeFileName")
    End Function
    Public Function makeFltFileName(ByVal theFileName As String) As String
        Throw New NotImplementedException("makeFltFileName")
    End Function
    Public Function shortPathFile(ByVal thePath As String, ByVal maxLen As Integer) As String
        Throw New NotImplementedException("shortPathFile")
    End Function
    Public Function createTMPfile(ByVal part1 As String, ByVal part2 As String) As Boolean
        Throw New NotImplementedException("createTMPfile")
    End Function
    Public Sub resetStringArray(ByRef theArray() As String, ByVal newUpperBound As Integer, ByVal keepContent As Boolean)
        Throw New NotImplementedException("resetStringArray")
    End Sub
    Public Sub resetTwoDimStringArray(ByVal theArray(,) As String)
        Throw New NotImplementedException("resetTwoDimStringArray")
    End Sub
End Module
