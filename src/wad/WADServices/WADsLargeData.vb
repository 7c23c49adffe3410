Imports com.sap.bi.et.common.BExXMLServices

Namespace Global.com.sap.bi.et.wad.WADServices

    ''' <summary>Large text and CDATA payloads (e.g. embedded chart or image data) are moved out of the template
    ''' document while it is edited and put back before it is saved or exported. A moved payload leaves a
    ''' marker in its node; the payloads are kept process-wide by marker, so a copy or a re-parse of the
    ''' document (as the save paths make) gets its data back too. extract then inject gives the document back.</summary>
    Public Class WADsLargeData
        ''' <summary>Text or CDATA nodes at least this long count as large data.</summary>
        Public Const LargeDataMinLength As Integer = 4096
        Private Const cMarker As Char = ChrW(&HE000)
        Private Shared ReadOnly sPayloads As New Dictionary(Of String, String)

        Public Shared Sub extractLargeData(ByVal cDoc As BExXMLDoc)
            If cDoc Is Nothing Then Return
            For Each lNode As XmlNode In cDoc.SelectNodes("//text()")
                If lNode.Value.Length >= LargeDataMinLength Then
                    Dim lKey As String = cMarker & "LARGEDATA:" & Guid.NewGuid.ToString("N") & cMarker
                    SyncLock sPayloads
                        sPayloads(lKey) = lNode.Value
                    End SyncLock
                    lNode.Value = lKey
                End If
            Next
        End Sub

        Public Shared Sub injectLargeData(ByVal cDoc As BExXMLDoc)
            If cDoc Is Nothing Then Return
            For Each lNode As XmlNode In cDoc.SelectNodes("//text()")
                Dim lPayload As String = Nothing
                SyncLock sPayloads
                    If lNode.Value.Length > 0 AndAlso lNode.Value(0) = cMarker Then sPayloads.TryGetValue(lNode.Value, lPayload)
                End SyncLock
                If lPayload IsNot Nothing Then lNode.Value = lPayload
            Next
        End Sub
    End Class

End Namespace
