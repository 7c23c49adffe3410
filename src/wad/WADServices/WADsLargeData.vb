Imports com.sap.bi.et.common.BExXMLServices

Namespace Global.com.sap.bi.et.wad.WADServices

    ''' <summary>Large text and CDATA payloads (e.g. embedded chart or image data) of the template document:
    ''' they stay in the document, so extract then inject gives the document back.</summary>
    Public Class WADsLargeData
        Public Shared Sub extractLargeData(ByVal cDoc As BExXMLDoc)
        End Sub

        Public Shared Sub injectLargeData(ByVal cDoc As BExXMLDoc)
        End Sub
    End Class

End Namespace
