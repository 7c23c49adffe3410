Imports com.sap.bi.et.common.BExXMLServices

Namespace Global.com.sap.bi.et.wad.WADServices

    ''' <summary>One XML message list: &lt;messages&gt;&lt;message type="E" class="CLS" number="001" location="..."&gt;
    ''' &lt;param&gt;v1&lt;/param&gt;...&lt;/message&gt;&lt;/messages&gt;. Adding to an empty document creates the list.</summary>
    Public Class WADsMessages

        ''' <summary>
        ''' The type, class, number and parameters of one message, as AddMessage writes them.
        ''' </summary>
        Public Class XMLMsg
            Public ReadOnly Type As String
            Public ReadOnly MsgClass As String
            Public ReadOnly Number As String
            Public ReadOnly Params As String()

            Public Sub New(ByVal iType As String, ByVal iMsgClass As String, ByVal iNumber As String, ByVal iParams() As String)
                Type = iType
                MsgClass = iMsgClass
                Number = iNumber
                ' Nothing becomes an empty array, so AddMessage can loop over Params without a
                ' null check.
                Params = If(iParams, New String() {})
            End Sub
        End Class

        ''' <summary>
        ''' Both adding methods go through here, so a document without a root gets a messages
        ''' element before anything is appended; an existing root of any name is used as it is.
        ''' </summary>
        Private Shared Function Root(ByVal cDoc As BExXMLDoc) As XmlElement
            If cDoc.DocumentElement Is Nothing Then cDoc.AppendChild(cDoc.CreateElement("messages"))
            Return cDoc.DocumentElement
        End Function

        Public Shared Sub AddMessage(ByVal cDoc As BExXMLDoc, ByVal iMsg As XMLMsg)
            Dim lMsg As XmlElement = CType(Root(cDoc).AppendChild(cDoc.CreateElement("message")), XmlElement)
            lMsg.SetAttribute("type", iMsg.Type)
            lMsg.SetAttribute("class", iMsg.MsgClass)
            lMsg.SetAttribute("number", iMsg.Number)
            For Each lParam As String In iMsg.Params
                ' One param child per parameter, in array order: {"A","B"} gives two params.
                lMsg.AppendChild(cDoc.CreateElement("param")).InnerText = lParam
            Next
        End Sub

        ''' <summary>Adds the message elements of a message list string (empty: none), with the tag location when
        ''' given; returns how many were added.</summary>
        Public Shared Function AddMessages(ByVal cDoc As BExXMLDoc, ByVal iXml As String, Optional ByVal iTagLocation As String = Nothing) As Integer
            ' The root is fetched before the empty check, so even a blank string leaves the
            ' document with a messages root.
            Dim lRoot As XmlElement = Root(cDoc)
            If String.IsNullOrEmpty(iXml) OrElse iXml.Trim.Length = 0 Then Return 0
            Dim lSource As New XmlDocument()
            ' Text that is no XML throws here, and nothing is added.
            lSource.LoadXml(iXml)
            Dim lCount As Integer = 0
            ' Only the direct message children of the source's root count; nested or namespaced
            ' ones are skipped.
            For Each lNode As XmlNode In lSource.DocumentElement.SelectNodes("message")
                ' Deep import copies the message with its params into cDoc, since a node of
                ' another document can't be appended directly.
                Dim lMsg As XmlElement = CType(lRoot.AppendChild(cDoc.ImportNode(lNode, True)), XmlElement)
                ' Overwrites a location the imported message already has.
                If Not String.IsNullOrEmpty(iTagLocation) Then lMsg.SetAttribute("location", iTagLocation)
                lCount += 1
            Next
            Return lCount
        End Function

    End Class

End Namespace
