Imports com.sap.bi.et.wad.WADConst

Namespace Global.com.sap.bi.et.wad.pageobjects

    ''' <summary>Creates web templates and keeps the open ones; the last one created is the current one.</summary>
    Public Class WebTemplateFactory
        Implements IWebTemplateFactory

        Public Shared ReadOnly DefInstance As New WebTemplateFactory()
        Private Shared ReadOnly smTemplates As New List(Of WebTemplate)

        Public Shared Property CurTemplate As WebTemplate

        Public Shared ReadOnly Property AllTemplates As IWebTemplate()
            Get
                Return smTemplates.ToArray()
            End Get
        End Property

        ''' <summary>A new template, open from now on; iIsNew gives its IsNew flag.</summary>
        Public Function CreateNewTemplate(ByVal iIsNew As Boolean, ByVal iTechName As String, Optional ByVal iText As String = "") As IWebTemplate Implements IWebTemplateFactory.CreateNewTemplate
            Dim lTemplate As New WebTemplate(iIsNew, iTechName, iText)
            smTemplates.Add(lTemplate)
            CurTemplate = lTemplate
            Return lTemplate
        End Function

        ''' <summary>The open template of that name (the last opened one); Nothing for an empty name.</summary>
        Public Shared Function FindTemplateByTechName(ByVal iTechName As String) As WebTemplate
            If String.IsNullOrEmpty(iTechName) Then Return Nothing
            Return smTemplates.FindLast(Function(ByVal iTemplate As WebTemplate) iTemplate.TechName = iTechName)
        End Function

        ''' <summary>The open template whose XML model holds iNode.</summary>
        Public Shared Function FindTemplateByOwnerDocument(ByVal iNode As XmlNode) As WebTemplate
            Dim lDoc As XmlDocument = If(TypeOf iNode Is XmlDocument, CType(iNode, XmlDocument), iNode.OwnerDocument)
            Return smTemplates.FindLast(Function(ByVal iTemplate As WebTemplate) iTemplate.XML IsNot Nothing AndAlso iTemplate.XML Is lDoc)
        End Function

        Public Shared Sub DeleteTemplate(ByVal iTemplate As WebTemplate)
            CloseTemplate(iTemplate)
        End Sub

        Public Shared Sub CloseTemplate(ByVal iTemplate As IWebTemplate)
            smTemplates.Remove(TryCast(iTemplate, WebTemplate))
            If CurTemplate Is iTemplate Then CurTemplate = If(smTemplates.Count = 0, Nothing, smTemplates(smTemplates.Count - 1))
        End Sub

    End Class

End Namespace
