Imports com.sap.bi.et.common.BExXMLServices

Namespace Global.com.sap.bi.et.wad.WADServices

    Public Class WADsBIXDoc

        ''' <summary>Loads XML whose prefixes (bi:, h:, ...) may be undeclared: they resolve through the given
        ''' namespace manager, or BINamespaceManager's when Nothing.</summary>
        Public Shared Sub LoadXMLForcingNamespaces(ByVal cDoc As BExXMLDoc, ByVal iXml As String, ByVal iNamespaces As XmlNamespaceManager)
            Dim lNamespaces As XmlNamespaceManager = If(iNamespaces, BINamespaceManager.xmlnsmgr)
            Dim lContext As New XmlParserContext(Nothing, lNamespaces, Nothing, XmlSpace.None)
            Using lReader As XmlReader = XmlReader.Create(New StringReader(iXml), New XmlReaderSettings(), lContext)
                cDoc.Load(lReader)
            End Using
        End Sub

        Public Class Simple
            ''' <summary>The value attribute of the item's parameter child (&lt;bi:param name="..." value="..."/&gt;),
            ''' or the default when the item has no such parameter.</summary>
            Public Shared Function getParameterValueOrDefault(ByVal iItem As XmlElement, ByVal iName As String, ByVal iDefault As String) As String
                For Each lNode As XmlNode In iItem.ChildNodes
                    Dim lParam As XmlElement = TryCast(lNode, XmlElement)
                    If lParam IsNot Nothing AndAlso lParam.LocalName = "param" AndAlso lParam.GetAttribute("name") = iName Then
                        Return lParam.GetAttribute("value")
                    End If
                Next
                Return iDefault
            End Function
        End Class

        Public Class WADTagLocation
            ''' <summary>An XPath of the node from the document element, e.g. "/bi:bisp[1]/bi:command[2]" (position
            ''' among the siblings of the same name).</summary>
            Public Shared Function GetTagLocation(ByVal iNode As XmlNode) As String
                Dim lPath As String = ""
                Dim lNode As XmlNode = iNode
                While lNode IsNot Nothing AndAlso lNode.NodeType = XmlNodeType.Element
                    Dim lPos As Integer = 1
                    Dim lSibling As XmlNode = lNode.PreviousSibling
                    While lSibling IsNot Nothing
                        If lSibling.NodeType = XmlNodeType.Element AndAlso lSibling.Name = lNode.Name Then lPos += 1
                        lSibling = lSibling.PreviousSibling
                    End While
                    lPath = "/" & lNode.Name & "[" & lPos.ToString & "]" & lPath
                    lNode = lNode.ParentNode
                End While
                Return lPath
            End Function
        End Class

    End Class

    Public Class WADsClipBoardGeneration
        Public Class SystemServices
            ''' <summary>True when the data is on the clipboard, False when it can't be opened.</summary>
            Public Shared Function SetClipboard(ByVal iData As DataObject) As Boolean
                Try
                    Clipboard.SetDataObject(iData, True)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End Function
        End Class
    End Class

End Namespace
