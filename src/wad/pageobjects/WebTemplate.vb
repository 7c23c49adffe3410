Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX2
Imports com.sap.bi.et.wad.WADConst

Namespace Global.com.sap.bi.et.wad.pageobjects

    ''' <summary>
    ''' A 7.0 web template: its document text, the XML model parsed from it (a BExXMLDoc in which
    ''' bi: elements of the bisp namespace describe items, parameters and data providers), the
    ''' texts kept from the server, and the state flags the services set.
    ''' </summary>
    Public Class WebTemplate
        Implements IWebTemplate

        Private mTechName As String
        Private mTxtLG As String
        Private mIsModified As Boolean
        Private mDocumentText As String
        Private mXML As BExXMLDoc
        Private mStoredXml As String
        Private ReadOnly mState As New WebTemplateState()
        Private ReadOnly mTexts As New List(Of RSZW_X_TEMPLATETEXT)
        Private mValidationErrors As BExXMLDoc
        Private ReadOnly mIncludes As New Hashtable()

        Protected Friend Sub New(ByVal iIsNew As Boolean, ByVal iTechName As String, ByVal iText As String)
            IsNew = iIsNew
            mTechName = iTechName
            mTxtLG = iText
        End Sub

        Public ReadOnly Property TechName As String Implements IWebTemplate.TechName
            Get
                Return mTechName
            End Get
        End Property

        ''' <summary>The text in the logon language; a change marks the template modified.</summary>
        Public Property TxtLG As String Implements IWebTemplate.TxtLG
            Get
                Return mTxtLG
            End Get
            Set(ByVal value As String)
                If value <> mTxtLG Then IsModified = True
                mTxtLG = value
            End Set
        End Property

        ' Prompts name the template by it: text and name, or whichever is set.
        Public ReadOnly Property TechText As String Implements IWebTemplate.TechText
            Get
                If String.IsNullOrEmpty(mTxtLG) Then Return mTechName
                If String.IsNullOrEmpty(mTechName) Then Return mTxtLG
                Return mTxtLG & " (" & mTechName & ")"
            End Get
        End Property

        Public Property IsNew As Boolean Implements IWebTemplate.IsNew
        Public Property BEknown As Boolean Implements IWebTemplate.BEknown
        Public Property SrcFile As Boolean Implements IWebTemplate.SrcFile
        Public Property Orig3XDocumentText As String Implements IWebTemplate.Orig3XDocumentText
        Public Property LastChangedOn As String Implements IWebTemplate.LastChangedOn
        Public Property LastChangedBy As String Implements IWebTemplate.LastChangedBy
        Public Property Owner As String Implements IWebTemplate.Owner

        ''' <summary>Clearing the flag (after a load or save) makes the current XML the stored one.</summary>
        Public Property IsModified As Boolean Implements IWebTemplate.IsModified
            Get
                Return mIsModified
            End Get
            Set(ByVal value As Boolean)
                mIsModified = value
                If Not value Then mStoredXml = If(mXML Is Nothing, Nothing, mXML.OuterXml)
            End Set
        End Property

        Public WriteOnly Property LastStoredXml As BExXMLDoc
            Set(ByVal value As BExXMLDoc)
                mStoredXml = If(value Is Nothing, Nothing, value.OuterXml)
            End Set
        End Property

        Public ReadOnly Property isStoredXmlHasChanged As Boolean Implements IWebTemplate.isStoredXmlHasChanged
            Get
                Return mIsModified OrElse (mStoredXml IsNot Nothing AndAlso mXML IsNot Nothing AndAlso mXML.OuterXml <> mStoredXml)
            End Get
        End Property

        Public ReadOnly Property TemplateState As WebTemplateState Implements IWebTemplate.TemplateState
            Get
                Return mState
            End Get
        End Property

        ''' <summary>The XML model, Nothing until XML was set.</summary>
        Public ReadOnly Property XML As BExXMLDoc
            Get
                Return mXML
            End Get
        End Property

        ''' <summary>The XML model: when the last text set was no XML, the last valid one.</summary>
        Public ReadOnly Property CurrentBestXML As BExXMLDoc
            Get
                Return mXML
            End Get
        End Property

        ''' <summary>The text of the valid XML model, else the document text as set.</summary>
        Public ReadOnly Property ValidDocumentText As String Implements IWebTemplate.ValidDocumentText
            Get
                If mState.XMLValid AndAlso mXML IsNot Nothing Then Return mXML.OuterXml
                Return If(mDocumentText, "")
            End Get
        End Property

        Public Sub SetDocumentText(ByVal iText As String) Implements IWebTemplate.SetDocumentText
            mDocumentText = iText
            IsModified = True
        End Sub

        ''' <summary>True when iXml is XML; with iApply it becomes the XML model, else only the XMLValid flag drops.</summary>
        Public Function TrySetXML(ByVal iXml As String, ByVal iApply As Boolean) As Boolean Implements IWebTemplate.TrySetXML
            Dim lDoc As New BExXMLDoc()
            Try
                lDoc.LoadXml(iXml)
            Catch ex As Exception
                If iApply Then mState.XMLValid = False
                Return False
            End Try
            Return TrySetXMLFromDocument(lDoc, iApply)
        End Function

        Public Function TrySetXMLFromDocument(ByVal iDoc As BExXMLDoc, ByVal iApply As Boolean) As Boolean Implements IWebTemplate.TrySetXMLFromDocument
            If iDoc Is Nothing OrElse iDoc.DocumentElement Is Nothing Then Return False
            If iApply Then
                mXML = iDoc
                mState.XMLValid = True
                IsModified = True
            End If
            Return True
        End Function

        ''' <summary>Replaces text and XML model by iXml at once; XML that does not parse throws.</summary>
        Public Sub SetXMLFromStringDirect(ByVal iXml As String)
            Dim lDoc As New BExXMLDoc()
            lDoc.LoadXml(iXml)
            mDocumentText = iXml
            mXML = lDoc
            mState.XMLValid = True
            IsModified = True
        End Sub

        ' No editor holds another state here, so a valid model is taken
        ' from the document text when there is none.
        Public Function ObtainValidAcceptedXMLState() As Boolean
            If Not mState.XMLValid AndAlso mDocumentText IsNot Nothing Then TrySetXML(mDocumentText, True)
            Return True
        End Function

        ''' <summary>The messages of the last validation or text alignment (Nothing when cleared).</summary>
        Public ReadOnly Property ValidationErrors As BExXMLDoc
            Get
                Return mValidationErrors
            End Get
        End Property

        Public Sub SetValidationErrors(ByVal iMessages As BExXMLDoc)
            mValidationErrors = iMessages
        End Sub

        ''' <summary>Takes over texts, document text and a copy of the XML; name and flags stay.</summary>
        Public Sub CopyContentFromTemplate(ByVal iSource As WebTemplate)
            mDocumentText = iSource.mDocumentText
            Orig3XDocumentText = iSource.Orig3XDocumentText
            mXML = If(iSource.mXML Is Nothing, Nothing, CopyOf(iSource.mXML))
            mState.XMLValid = iSource.mState.XMLValid
            mState.XMLAbout = iSource.mState.XMLAbout
            mTxtLG = iSource.mTxtLG
            mTexts.Clear()
            mTexts.AddRange(iSource.mTexts)
            IsModified = True
        End Sub

        Public Sub UpdateTemplateTextAndName(ByVal iTechName As String, ByVal iText As String) Implements IWebTemplate.UpdateTemplateTextAndName
            If iTechName <> mTechName Then IsModified = True
            mTechName = iTechName
            TxtLG = iText
        End Sub

        ''' <summary>Takes the text of the logon language from the server's head texts.</summary>
        Public Sub SetTemplateHeadTextsFromR3Table(ByVal itHeadTexts As RSDT_X_HEADTXTTable)
            If itHeadTexts Is Nothing Then Return
            For Each lRow As RSDT_X_HEADTXT In itHeadTexts
                If lRow.LANGU = LogonLanguage() Then mTxtLG = lRow.TXTLG
            Next
        End Sub

        Public Sub SetTemplateTextsFromR3Table(ByVal itTexts As RSZW_X_TEMPLATETEXTTable) Implements IWebTemplate.SetTemplateTextsFromR3Table
            mTexts.Clear()
            If itTexts IsNot Nothing Then AddTextCopies(itTexts, mTexts)
        End Sub

        Public Sub GetTemplateTextsFromR3Table(ByVal ctTexts As RSZW_X_TEMPLATETEXTTable) Implements IWebTemplate.GetTemplateTextsFromR3Table
            AddTextCopies(mTexts, ctTexts)
        End Sub

        ''' <summary>Adds a copy of each text row to cTexts.</summary>
        Friend Shared Sub AddTextCopies(ByVal iTexts As IEnumerable(Of RSZW_X_TEMPLATETEXT), ByVal cTexts As List(Of RSZW_X_TEMPLATETEXT))
            For Each lRow As RSZW_X_TEMPLATETEXT In iTexts
                cTexts.Add(New RSZW_X_TEMPLATETEXT With {.TEXTID = lRow.TEXTID, .LANGU = lRow.LANGU, .TXTLG = lRow.TXTLG})
            Next
        End Sub

        Public ReadOnly Property ItemTags As IEnumerable Implements IWebTemplate.ItemTags
            Get
                If mXML Is Nothing Then Return New XmlElement() {}
                Return mXML.SelectNodes("//bi:item[@webitem]", BINamespaceManager.xmlnsmgr)
            End Get
        End Property

        Public ReadOnly Property PropertyTagNode As XmlElement Implements IWebTemplate.PropertyTagNode
            Get
                If mXML Is Nothing Then Return Nothing
                Return CType(mXML.SelectSingleNode("//bi:template_properties", BINamespaceManager.xmlnsmgr), XmlElement)
            End Get
        End Property

        Public ReadOnly Property DataProvider As IEnumerable(Of IWebDataProvider) Implements IWebTemplate.DataProvider
            Get
                Dim lList As New List(Of IWebDataProvider)
                If mXML IsNot Nothing Then
                    For Each lNode As XmlElement In mXML.SelectNodes("//bi:data_provider", BINamespaceManager.xmlnsmgr)
                        lList.Add(New WADPageObjects.WebDataProvider(lNode))
                    Next
                End If
                Return lList
            End Get
        End Property

        ''' <summary>The reusable items the item tags reference, by name: the open item's node, else the tag.</summary>
        Public Function UsedItemsColl(ByVal iWithRenderers As Boolean) As Hashtable Implements IWebTemplate.UsedItemsColl
            Dim lUsed As New Hashtable()
            For Each lTag As XmlElement In ItemTags
                Dim lItem As XmlElement = If(WebItemTag.LibItem(lTag), lTag)
                If iWithRenderers OrElse Not WebLibItem.IsRendererNode(lItem) Then lUsed(WebLibItem.TechName(lItem)) = lItem
            Next
            Return lUsed
        End Function

        ''' <summary>The sources of the templates included by the last TnT merge, by name.</summary>
        Public ReadOnly Property IncludeTemplateSources As Hashtable
            Get
                Return mIncludes
            End Get
        End Property

        Public Sub addIncludeTemplateSource(ByVal iTechName As String, ByVal iSource As BExXMLDoc) Implements IWebTemplate.addIncludeTemplateSource
            mIncludes(iTechName) = iSource
        End Sub

        ''' <summary>A copy of the XML without the content merged in from included templates.</summary>
        Public Function CleanseTnTBeforeSave() As BExXMLDoc Implements IWebTemplate.CleanseTnTBeforeSave
            If mXML Is Nothing Then Return New BExXMLDoc()
            If mXML.SelectSingleNode("//bi:tnt_merge", BINamespaceManager.xmlnsmgr) Is Nothing Then Return CopyOf(mXML)
            Dim lArgs As New BExXSLTArgumentList()
            lArgs.AddParam("TNTCLEANSEALL", "X")
            Return mXML.TransformByRule(WADConst.rules.TemplateMergeTnTCleanse.rule, lArgs)
        End Function

        Private Shared Function CopyOf(ByVal iDoc As BExXMLDoc) As BExXMLDoc
            Dim lCopy As New BExXMLDoc()
            lCopy.LoadXml(iDoc.OuterXml)
            Return lCopy
        End Function

        Friend Shared Function LogonLanguage() As String
            If CommunicationFactory.SAPConnection Is Nothing Then Return ""
            Return CommunicationFactory.SAPConnection.BWLanguage
        End Function

    End Class

End Namespace
