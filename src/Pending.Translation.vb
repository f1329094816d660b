' PENDING: routines not yet written (group Translation). Each is moved out of here as it is written for real.
Public Module PendingTranslation
    Public Sub XML_to_XLIFF(ByRef xmlText As String, ByVal zipChunk As Integer, ByVal zipPathName As String)
        Throw New NotImplementedException("XML_to_XLIFF")
    End Sub
    Public Sub XLIFF_to_XML(ByRef theText As String)
        Throw New NotImplementedException("XLIFF_to_XML")
    End Sub
    Public Function tagOpenXMLSegment_To_XLIFF(ByVal theSegment As String) As String
        Throw New NotImplementedException("tagOpenXMLSegment_To_XLIFF")
    End Function
    Public Function isTranslatable(ByVal theText As String) As Boolean
        Throw New NotImplementedException("isTranslatable")
    End Function
    Public Sub removeRedundantAttributes(ByRef thePar As String, ByRef translatableSegment As Boolean)
        Throw New NotImplementedException("removeRedundantAttributes")
    End Sub
    Public Sub loopToCollectAllSegments(ByVal theXML As String, ByVal segMode As Integer)
        Throw New NotImplementedException("loopToCollectAllSegments")
    End Sub
    Public Function tagXLIFFSegment_To_Display(ByVal theSeg As String, ByVal tagBase As Integer, ByVal tagsMode As Integer, ByVal forMTdoc As Boolean) As String
        Throw New NotImplementedException("tagXLIFFSegment_To_Display")
    End Function
    Public Function tagXLIFFSegment_To_HTML(ByVal theSeg As String, ByVal tagBase As Integer, ByVal foreColorHtml As String, ByVal backColorHtml As String, ByVal isSource As Boolean) As String
        Throw New NotImplementedException("tagXLIFFSegment_To_HTML")
    End Function
    Public Function untagXLIFFSegment_To_VisibleText(ByVal theSeg As String) As String
        Throw New NotImplementedException("untagXLIFFSegment_To_VisibleText")
    End Function
    Public Function isPlaceable(ByVal theWord As String) As Boolean
        Throw New NotImplementedException("isPlaceable")
    End Function
    Public Function isGlossaryPlaceable(ByRef glossaryTerm As String, ByVal glossaryIdx As Integer) As Boolean
        Throw New NotImplementedException("isGlossaryPlaceable")
    End Function
    Public Sub removeNonLiterals(ByRef theText As String)
        Throw New NotImplementedException("removeNonLiterals")
    End Sub
    Public Sub substituteNumbers(ByVal placeholderPrefix As String)
        Throw New NotImplementedException("substituteNumbers")
    End Sub
    Public Sub loopAllSegments()
        Throw New NotImplementedException("loopAllSegments")
    End Sub
    Public Sub analyseOneFile(ByVal theFileName As String)
        Throw New NotImplementedException("analyseOneFile")
    End Sub
    Public Sub addToAnalysis(ByVal theSource As String)
        Throw New NotImplementedException("addToAnalysis")
    End Sub
    Public Sub runCatConcordance()
        Throw New NotImplementedException("runCatConcordance")
    End Sub
    Public Sub addTermsToGlossary()
        Throw New NotImplementedException("addTermsToGlossary")
    End Sub
    Public Function getMinimalTM() As String
        Throw New NotImplementedException("getMinimalTM")
    End Function
    Public Function getGlossaryFileName() As String
        Throw New NotImplementedException("getGlossaryFileName")
    End Function
End Module
