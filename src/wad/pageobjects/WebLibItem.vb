Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.Communication.RZX2

Namespace Global.com.sap.bi.et.wad.pageobjects

    ''' <summary>
    ''' A reusable web item (BITM): a bi:item element as root of its own document. While open, the
    ''' root carries the item's name in its webitem attribute, as template item tags do.
    ''' </summary>
    Public Class WebLibItem

        Private ReadOnly mDoc As BExXMLDoc
        Private ReadOnly mTechName As String
        Private mText As String
        Private ReadOnly mHeadTexts As New List(Of RSDT_X_HEADTXT)
        Private ReadOnly mTexts As New List(Of RSZW_X_TEMPLATETEXT)

        Friend Sub New(ByVal iDoc As BExXMLDoc, ByVal iTechName As String, ByVal iText As String)
            mDoc = iDoc
            mTechName = iTechName
            mText = iText
        End Sub

        Public Property IsNew As Boolean
        Public Property IsModified As Boolean
        Public Property IsLocked As Boolean

        ''' <summary>The root element of the item's document (after a reload too), marked with the item's name.</summary>
        Public ReadOnly Property pNode As XmlElement
            Get
                Dim lRoot As XmlElement = mDoc.DocumentElement
                If lRoot IsNot Nothing AndAlso lRoot.GetAttribute("webitem") <> mTechName Then lRoot.SetAttribute("webitem", mTechName)
                Return lRoot
            End Get
        End Property

        Public ReadOnly Property TechName As String
            Get
                Return mTechName
            End Get
        End Property

        ''' <summary>The name of the reusable item an item element stands for or references ("" for Nothing).</summary>
        Public Shared ReadOnly Property TechName(ByVal iNode As XmlElement) As String
            Get
                If iNode Is Nothing Then Return ""
                Return iNode.GetAttribute("webitem")
            End Get
        End Property

        Public Shared Function RendType(ByVal iNode As XmlElement) As String
            If iNode Is Nothing Then Return ""
            Return iNode.GetAttribute("type")
        End Function

        ' Renderers are never locked through a template: an item whose type names a renderer.
        Friend Shared Function IsRendererNode(ByVal iNode As XmlElement) As Boolean
            Return RendType(iNode).EndsWith("RENDERER")
        End Function

        Public ReadOnly Property IsRenderer As Boolean
            Get
                Return IsRendererNode(pNode)
            End Get
        End Property

        ''' <summary>The text in the logon language; a change marks the item modified.</summary>
        Public Property Text As String
            Get
                Return mText
            End Get
            Set(ByVal value As String)
                If value <> mText Then IsModified = True
                mText = value
            End Set
        End Property

        Public Sub SetTextFromR3Table(ByVal itHeadTexts As RSDT_X_HEADTXTTable, ByVal itTexts As RSZW_X_TEMPLATETEXTTable)
            mHeadTexts.Clear()
            mTexts.Clear()
            If itHeadTexts IsNot Nothing Then
                For Each lRow As RSDT_X_HEADTXT In itHeadTexts
                    If lRow.LANGU = WebTemplate.LogonLanguage() Then mText = lRow.TXTLG Else mHeadTexts.Add(lRow)
                Next
            End If
            If itTexts IsNot Nothing Then
                For Each lRow As RSZW_X_TEMPLATETEXT In itTexts
                    mTexts.Add(lRow)
                Next
            End If
        End Sub

        ''' <summary>New tables: the kept head texts with Text in the logon language, and the kept item texts.</summary>
        Public Sub GetTextIntoR3Table(ByRef etHeadTexts As RSDT_X_HEADTXTTable, ByRef etTexts As RSZW_X_TEMPLATETEXTTable)
            etHeadTexts = New RSDT_X_HEADTXTTable()
            For Each lKept As RSDT_X_HEADTXT In mHeadTexts
                Dim lRow As RSDT_X_HEADTXT = etHeadTexts.AddNew()
                lRow.LANGU = lKept.LANGU
                lRow.TXTLG = lKept.TXTLG
            Next
            Dim lOwn As RSDT_X_HEADTXT = etHeadTexts.AddNew()
            lOwn.LANGU = WebTemplate.LogonLanguage()
            lOwn.TXTLG = mText
            etTexts = New RSZW_X_TEMPLATETEXTTable()
            WebTemplate.AddTextCopies(mTexts, etTexts)
        End Sub

    End Class

    ''' <summary>Creates reusable items and keeps the open ones by name.</summary>
    Public Class WebLibItemFactory

        Private Shared ReadOnly smItems As New Dictionary(Of String, WebLibItem)

        Public Shared Function FindWebLibItemByTechName(ByVal iTechName As String) As WebLibItem
            Dim lItem As WebLibItem = Nothing
            If iTechName IsNot Nothing Then smItems.TryGetValue(iTechName, lItem)
            Return lItem
        End Function

        Public Shared Sub RemoveWebLibItem(ByVal iItem As WebLibItem)
            If iItem IsNot Nothing AndAlso FindWebLibItemByTechName(iItem.TechName) Is iItem Then smItems.Remove(iItem.TechName)
        End Sub

        ''' <summary>The item of a server header and source, open from now on; iDoc (or a new document) takes the source.</summary>
        Public Shared Function NewLibItemFromString(ByVal iDoc As BExXMLDoc, ByVal iHead As RSDT_X_BITMHEAD, ByVal iSource As String) As WebLibItem
            Dim lDoc As BExXMLDoc = If(iDoc, New BExXMLDoc())
            lDoc.LoadXml(iSource)
            Dim lItem As New WebLibItem(lDoc, iHead.OBJID, iHead.TXTLG)
            smItems(iHead.OBJID) = lItem
            Return lItem
        End Function

        ''' <summary>A new, unsaved item: a copy of a template's item tag under the given name and text.</summary>
        Public Shared Function NewWebLibItemFromItemTag(ByVal iItemTag As XmlElement, ByVal iTechName As String, ByVal iText As String) As WebLibItem
            Dim lItem As New WebLibItem(New BExXMLDoc(iItemTag), iTechName, iText)
            lItem.IsNew = True
            lItem.IsModified = True
            Return lItem
        End Function

        ''' <summary>Registers the item under its name (replacing an older one of that name); its root names it.</summary>
        Public Shared Function AssureRegisteredAndAligned(ByVal iItem As WebLibItem) As WebLibItem
            smItems(iItem.TechName) = iItem
            iItem.pNode.SetAttribute("webitem", iItem.TechName)
            Return iItem
        End Function

        ''' <summary>
        ''' Removes from an item tag the parameters its reusable item holds; parameters the item
        ''' does not hold (purged from it) stay on the tag.
        ''' </summary>
        Public Shared Sub RemoveParamteresButKeepRWIPurgedParameters(ByVal iItemTag As XmlElement)
            Dim lItem As XmlElement = WebItemTag.LibItem(iItemTag)
            If lItem Is Nothing Then Return
            Dim lKept As New List(Of String)
            For Each lParam As XmlElement In lItem.SelectNodes("bi:param", BINamespaceManager.xmlnsmgr)
                lKept.Add(lParam.GetAttribute("name"))
            Next
            Dim lRemove As New List(Of XmlElement)
            For Each lParam As XmlElement In iItemTag.SelectNodes("bi:param", BINamespaceManager.xmlnsmgr)
                If lKept.Contains(lParam.GetAttribute("name")) Then lRemove.Add(lParam)
            Next
            For Each lParam As XmlElement In lRemove
                iItemTag.RemoveChild(lParam)
            Next
        End Sub

    End Class

    Public Class WebItemTag
        ''' <summary>The root of the open reusable item that the tag's webitem attribute names, or Nothing.</summary>
        Public Shared Function LibItem(ByVal iItemTag As XmlElement) As XmlElement
            If iItemTag Is Nothing Then Return Nothing
            Dim lItem As WebLibItem = WebLibItemFactory.FindWebLibItemByTechName(iItemTag.GetAttribute("webitem"))
            Return If(lItem Is Nothing, Nothing, lItem.pNode)
        End Function
    End Class

End Namespace
