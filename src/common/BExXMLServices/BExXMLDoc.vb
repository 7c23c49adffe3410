Namespace Global.com.sap.bi.et.common.BExXMLServices

    ''' <summary>An XML document with indented output and XSLT rules.</summary>
    Public Class BExXMLDoc
        Inherits XmlDocument

        Public Sub New()
        End Sub

        ''' <summary>A document whose root is a copy of iElement.</summary>
        Public Sub New(ByVal iElement As XmlElement)
            AppendChild(ImportNode(iElement, True))
        End Sub

        Public Function ToIndentString() As String
            Using lWriter As New StringWriter()
                Dim lXml As New XmlTextWriter(lWriter) With {.Formatting = Formatting.Indented}
                WriteTo(lXml)
                lXml.Flush()
                Return lWriter.ToString()
            End Using
        End Function

        ''' <summary>Runs the XSLT text iRule on this document and returns the result as a new document.</summary>
        Public Function TransformByRule(ByVal iRule As String, ByVal iArgs As BExXSLTArgumentList) As BExXMLDoc
            Dim lXslt As New System.Xml.Xsl.XslCompiledTransform()
            lXslt.Load(XmlReader.Create(New StringReader(iRule)))
            Dim lOut As New StringWriter()
            Dim lSettings As XmlWriterSettings = lXslt.OutputSettings.Clone()
            lSettings.OmitXmlDeclaration = True
            Using lWriter As XmlWriter = XmlWriter.Create(lOut, lSettings)
                lXslt.Transform(Me, If(iArgs, New BExXSLTArgumentList()), lWriter)
            End Using
            Dim lResult As New BExXMLDoc()
            lResult.LoadXml(lOut.ToString())
            ' The XML declaration is no node for XSLT: it is carried over from the source.
            If TypeOf FirstChild Is XmlDeclaration Then lResult.PrependChild(lResult.ImportNode(FirstChild, True))
            Return lResult
        End Function

        ''' <summary>Like TransformByRule, but this document takes the result; returns itself.</summary>
        Public Function TransformInplaceByRule(ByVal iRule As String, ByVal iArgs As BExXSLTArgumentList) As BExXMLDoc
            Dim lResult As BExXMLDoc = TransformByRule(iRule, iArgs)
            RemoveAll()
            For Each lNode As XmlNode In lResult.ChildNodes
                AppendChild(ImportNode(lNode, True))
            Next
            Return Me
        End Function
    End Class

    ''' <summary>Parameters of an XSLT rule: strings, and documents handed in as node-sets.</summary>
    Public Class BExXSLTArgumentList
        Inherits System.Xml.Xsl.XsltArgumentList

        Public Overloads Sub AddParam(ByVal iName As String, ByVal iValue As String)
            AddParam(iName, "", iValue)
        End Sub

        Public Sub AddXMLDoc(ByVal iName As String, ByVal iDoc As BExXMLDoc)
            AddParam(iName, "", iDoc.CreateNavigator())
        End Sub
    End Class

    ''' <summary>The prefixes of the template XPath queries: h (XHTML) and bi (the bisp namespace).</summary>
    Public Class BINamespaceManager
        Public Const cXHTML As String = "http://www.w3.org/1999/xhtml"
        Public Const cBISP As String = "http://xml.sap.com/2005/01/bi/wad/bisp"
        Private Shared smMgr As XmlNamespaceManager

        Public Shared ReadOnly Property xmlnsmgr As XmlNamespaceManager
            Get
                If smMgr Is Nothing Then
                    Dim lMgr As New XmlNamespaceManager(New NameTable())
                    lMgr.AddNamespace("h", cXHTML)
                    lMgr.AddNamespace("bi", cBISP)
                    smMgr = lMgr
                End If
                Return smMgr
            End Get
        End Property
    End Class

    Public Class BExXMLShared
        ''' <summary>The children of iTarget become copies of the children of iSource.</summary>
        Public Shared Sub AlignChildren(ByVal iTarget As XmlElement, ByVal iSource As XmlElement)
            While iTarget.HasChildNodes
                iTarget.RemoveChild(iTarget.FirstChild)
            End While
            For Each lChild As XmlNode In iSource.ChildNodes
                iTarget.AppendChild(iTarget.OwnerDocument.ImportNode(lChild, True))
            Next
        End Sub
    End Class

End Namespace
