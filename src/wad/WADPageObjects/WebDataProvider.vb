Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.WADConst

Namespace Global.com.sap.bi.et.wad.WADPageObjects

    ''' <summary>
    ''' A data provider of a template: a bi:data_provider element named by its name attribute,
    ''' whose initial state is the first bi:param named QUERY, INFOCUBE, QUERYVIEWID or
    ''' EXTERNAL_DATA, the value of that param being the technical name.
    ''' </summary>
    Public Class WebDataProvider
        Implements IWebDataProvider

        ' In the order of EnumDataDPInitialStateType.
        Private Shared ReadOnly smStates As String() = {"QUERY", "INFOCUBE", "QUERYVIEWID", "EXTERNAL_DATA"}
        Private ReadOnly mNode As XmlElement

        Public Sub New(ByVal iNode As XmlElement)
            mNode = iNode
        End Sub

        Private Function StateParam() As XmlElement
            For Each lParam As XmlElement In mNode.SelectNodes("bi:param", BINamespaceManager.xmlnsmgr)
                If Array.IndexOf(smStates, lParam.GetAttribute("name")) >= 0 Then Return lParam
            Next
            Return Nothing
        End Function

        Public ReadOnly Property ID As String Implements IWebDataProvider.ID
            Get
                Return mNode.GetAttribute("name")
            End Get
        End Property

        Public ReadOnly Property TechnicalName As String Implements IWebDataProvider.TechnicalName
            Get
                Dim lParam As XmlElement = StateParam()
                Return If(lParam Is Nothing, "", lParam.GetAttribute("value"))
            End Get
        End Property

        ''' <summary>A provider without a state param counts as a query.</summary>
        Public ReadOnly Property InitialStateType As IWebDataProvider.EnumDataDPInitialStateType Implements IWebDataProvider.InitialStateType
            Get
                Dim lParam As XmlElement = StateParam()
                If lParam Is Nothing Then Return IWebDataProvider.EnumDataDPInitialStateType.cfgQuery
                Return CType(Array.IndexOf(smStates, lParam.GetAttribute("name")), IWebDataProvider.EnumDataDPInitialStateType)
            End Get
        End Property

        ' Nothing here initializes a view, so every view is asked of the server.
        Public ReadOnly Property ViewIsInitialized As Boolean Implements IWebDataProvider.ViewIsInitialized
            Get
                Return False
            End Get
        End Property

        ''' <summary>Empties the technical name; the kind of initial state stays.</summary>
        Public Sub Clear() Implements IWebDataProvider.Clear
            Dim lParam As XmlElement = StateParam()
            If lParam IsNot Nothing Then lParam.SetAttribute("value", "")
        End Sub

    End Class

End Namespace
