Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.Communication.RZX2

Namespace Global.com.sap.bi.et.wad.WADConst

    ''' <summary>A web template of the designer: its document text, XML model, server texts and state flags.</summary>
    Public Interface IWebTemplate
        ReadOnly Property TechName As String
        Property TxtLG As String
        ReadOnly Property TechText As String
        Property IsNew As Boolean
        Property IsModified As Boolean
        Property BEknown As Boolean
        Property SrcFile As Boolean
        Property Orig3XDocumentText As String
        Property LastChangedOn As String
        Property LastChangedBy As String
        Property Owner As String
        ReadOnly Property ValidDocumentText As String
        ReadOnly Property TemplateState As WebTemplateState
        ReadOnly Property isStoredXmlHasChanged As Boolean
        ''' <summary>The bi:item elements that reference a reusable item through their webitem attribute.</summary>
        ReadOnly Property ItemTags As IEnumerable
        ReadOnly Property PropertyTagNode As XmlElement
        ReadOnly Property DataProvider As IEnumerable(Of IWebDataProvider)
        Sub addIncludeTemplateSource(ByVal iTechName As String, ByVal iSource As BExXMLDoc)
        Function UsedItemsColl(ByVal iWithRenderers As Boolean) As Hashtable
        Sub SetTemplateTextsFromR3Table(ByVal itTexts As RSZW_X_TEMPLATETEXTTable)
        Sub GetTemplateTextsFromR3Table(ByVal ctTexts As RSZW_X_TEMPLATETEXTTable)
        Sub SetDocumentText(ByVal iText As String)
        Function TrySetXML(ByVal iXml As String, ByVal iApply As Boolean) As Boolean
        Function TrySetXMLFromDocument(ByVal iDoc As BExXMLDoc, ByVal iApply As Boolean) As Boolean
        Sub UpdateTemplateTextAndName(ByVal iTechName As String, ByVal iText As String)
        Function CleanseTnTBeforeSave() As BExXMLDoc
    End Interface

    ''' <summary>Whether the template's XML model is valid; XMLAbout marks a template whose XML is not to be saved.</summary>
    Public Class WebTemplateState
        Public XMLValid As Boolean
        Public XMLAbout As Boolean
    End Class

    Public Interface IWebTemplateFactory
        Function CreateNewTemplate(ByVal iIsNew As Boolean, ByVal iTechName As String, Optional ByVal iText As String = "") As IWebTemplate
    End Interface

    ''' <summary>A data provider of a template (a bi:data_provider element).</summary>
    Public Interface IWebDataProvider
        Enum EnumDataDPInitialStateType
            cfgQuery
            cfgInfoCube
            cfgQueryView
            evtExternalData
        End Enum
        ReadOnly Property ID As String
        ReadOnly Property TechnicalName As String
        ReadOnly Property InitialStateType As EnumDataDPInitialStateType
        ReadOnly Property ViewIsInitialized As Boolean
        Sub Clear()
    End Interface

End Namespace
