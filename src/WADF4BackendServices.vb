' Registers a routine that the F4 help provider calls to turn a data provider's XML node into
' backend request parameters. The shared constructor runs init, which assigns the delegate only
' once; AddDPToItParams then reads the node, adds one parameter row naming the query, InfoCube or
' query view, and extends the caller's key string with a tagged copy of that name.
Imports com.sap.bi.et.common.BExCommunication
Imports com.sap.bi.et.wad.WADPageObjects
Imports com.sap.bi.et.wad.WADConversion

Imports com.sap.bi.et.common.BExObjects

Imports com.sap.bi.et.common.BExControls
Imports com.sap.bi.et.communication.rrxws
Imports System.Xml

Public Class WADF4BackendServices
    Private Shared smInitialized As Boolean
    '*****************************************************************************************************
    '*
    Shared Sub New()
        init()
    End Sub

    '*****************************************************************************************************
    '*
    Public Shared Sub init()
        ' The shared flag makes init run its body once: the shared constructor already calls it,
        ' so any later explicit call does nothing.
        If Not smInitialized Then
            smInitialized = True
            wadservices.WADF4HelpProvider.AddDPToItParams = AddressOf AddDPToItParams
        End If
    End Sub

    '*****************************************************************************************************
    '* Fill itParams table datasource
    Private Shared Sub AddDPToItParams(ByVal iDPNode As Xml.XmlElement, ByVal cTParams As RSWEBPUB_T_PARAMETER, ByRef cKey As String)
        Dim mDP As wad.WADPageObjects.WebDataProvider
        Dim mParam As RSWEBPUB_S_PARAMETER

        ' A missing node adds no row and leaves cKey unchanged.
        If iDPNode Is Nothing Then
            Return
        End If

        mDP = New WebDataProvider(iDPNode)
        If mDP.InitialStateType = WADConst.IWebDataProvider.EnumDataDPInitialStateType.cfgQuery Then
            ' An empty technical name adds nothing, for each of the three provider kinds.
            If Not mDP.TechnicalName = String.Empty Then
                mParam = CType(cTParams.CreateNewRow, RSWEBPUB_S_PARAMETER)
                mParam.PARAMETER = "QUERY"
                mParam.VALUE = mDP.TechnicalName
                ' Example: with cKey "X" and query ZQ1 the key becomes "X;QU=ZQ1"; the QU, IC and
                ' QV prefixes keep keys for different provider kinds apart even when their names
                ' match.
                cKey = cKey & ";QU=" & mParam.VALUE
                cTParams.Add(mParam)
            End If
        ElseIf mDP.InitialStateType = WADConst.IWebDataProvider.EnumDataDPInitialStateType.cfgInfoCube Then
            If Not mDP.TechnicalName = String.Empty Then
                mParam = CType(cTParams.CreateNewRow, RSWEBPUB_S_PARAMETER)
                mParam.PARAMETER = "INFOCUBE"
                mParam.VALUE = mDP.TechnicalName
                cTParams.Add(mParam)
                cKey = cKey & ";IC=" & mParam.VALUE
            End If
        ElseIf mDP.InitialStateType = WADConst.IWebDataProvider.EnumDataDPInitialStateType.cfgQueryView Then
            If Not mDP.TechnicalName = String.Empty Then
                mParam = CType(cTParams.CreateNewRow, RSWEBPUB_S_PARAMETER)
                mParam.PARAMETER = "QUERYVIEWID"
                mParam.VALUE = mDP.TechnicalName
                cKey = cKey & ";QV=" & mParam.VALUE
                cTParams.Add(mParam)
            End If
        Else
            ' Any other initial state type only traces a failure; no parameter is added and cKey
            ' stays as it was.
            common.appl.Log.Trace.Fail("This Dataprovider type not supported", "")
        End If
    End Sub


End Class
