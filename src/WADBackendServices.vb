' Wraps backend remote calls for the web design tool: authorization checks on reusable web items,
' member type lookup within a query, view-to-query and view property lookups, query existence
' checks, and launching help and documentation. Each call fills request parameters, calls through
' CommunicationFactory, and reads results back from ByRef arguments and tables, with several
' methods passing the return code to WADRFCMessageDisplay. Some calls are bracketed by
' State.ServerCall and State.Free, and the authorization check also pairs SetBusyState(True) with
' SetBusyState(False). The help and documentation launchers act only while CommunicationFactory
' reports a connection.
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.common.BExTrace
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.BExURLServices
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Communication.RZX2
Imports com.sap.bi.et.wad.info
Imports com.sap.bi.et.wad.WADConst
Imports com.sap.bi.et.wad.WADServices

Public Class WADBackendServices

    Private mDataInitialized As Boolean

    ''' <summary>
    ''' Mode 2 asks only for the change authorization flag.
    ''' </summary>
    Public Shared Function CheckReusableWebItemChangeAuth(ByVal iTechName As String, ByRef eChangeAuth As Boolean) As Boolean
        Return CheckReusableWebItemAuthInternal(iTechName, 2, eChangeAuth)
    End Function

    ''' <summary>
    ''' Mode 1 asks only for the display authorization flag.
    ''' </summary>
    Public Shared Function CheckReusableWebItemDisplayAuth(ByVal iTechName As String, ByRef eDisplayAuth As Boolean) As Boolean
        Return CheckReusableWebItemAuthInternal(iTechName, 1, eDisplayAuth)
    End Function

    ''' <summary>
    ''' Mode 0 needs both flags set for eAuth to be True.
    ''' </summary>
    Public Shared Function CheckReusableWebItemChangeAndDisplayAuth(ByVal iTechName As String, ByRef eChangeDisplayAuth As Boolean) As Boolean
        Return CheckReusableWebItemAuthInternal(iTechName, 0, eChangeDisplayAuth)
    End Function

    ''' <summary>
    ''' Asks the server for the object's bitmap with CHECK_AUTH_ONLY and reads the two authorization
    ''' flags from etdetbitmap. The return value tells whether the call itself succeeded; eAuth is
    ''' assigned only on success and only for modes 0, 1 and 2, so on failure or any other mode it
    ''' keeps the caller's value.
    ''' </summary>
    Private Shared Function CheckReusableWebItemAuthInternal(ByVal iTechName As String, ByVal iMode As Integer, ByRef eAuth As Boolean) As Boolean

        BExTrace.TraceLog("Checking authorization for Reusable Web Item '" + iTechName + "'...")

        ' The busy state started here is stopped on both return paths below, so any new early
        ' return must also call SetBusyState(False).
        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_CHECK_AUTHORIZATION_FOR_WEB_TEMPLATE", "Checking authorization for template '&1' ...", iTechName))

        Dim Caption As String = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_CHECK_TEMPLATE_AUTHORIZATION", "Check Template authorization")

        Dim version_cube As String
        Dim version_odso As String
        Dim eheadbitmap As RSDT_X_BITMHEAD
        Dim etdetbitmap As RSDT_EPAR_OBJGET
        Dim etheadtxt As RSDT_X_HEADTXTTable
        Dim etmessages As RZX2.BICS_PROV_T_MESSAGE
        Dim etheadcond As RSZW_X_TEMPLATETEXTTable

        Dim isparams As RSDT_IPAR_OBJGET

        ' Paired with State.Free after the Try block; because exceptions are caught, Free is
        ' reached whether or not the call throws.
        State.ServerCall("RZX2.RZX2_BITM_GET", Nothing)
        ' The output tables must exist before the call, which fills them.
        CommunicationFactory.RZX2.RZX2_BITM_GET_CreateTables(etheadtxt, etmessages, etheadcond)

        isparams = New RSDT_IPAR_OBJGET()

        ' Flags use the "X" for true convention, and the same convention is read back from
        ' CHANGE_AUTH and DISPL_AUTH.
        isparams.CHECK_AUTH_ONLY = "X"
        isparams.OBJID = iTechName

        Dim subrc As Integer
        Try
            CommunicationFactory.RZX2.RZX2_BITM_GET(isparams, version_cube, version_odso, subrc, eheadbitmap, etdetbitmap, etheadtxt, etmessages, etheadcond)

            WADRFCMessageDisplay.processRFCResult(etmessages, subrc, version_odso, "RZX2_BTMP_GET")
        Catch ex As Exception
            ' The code returned by ProcessRFCException replaces subrc, so a caught exception leads
            ' to the False return below when that code is non-zero.
            subrc = WADRFCMessageDisplay.ProcessRFCException(ex, subrc, "RZX2_BTMP_GET")
        End Try

        State.Free()

        If subrc <> 0 Then
            SetBusyState(False)
            Return False
        Else

            ' Example: CHANGE_AUTH = "X" and DISPL_AUTH = " " give True for mode 2, False for mode
            ' 1 and False for mode 0.
            Select Case iMode
                Case 2
                    eAuth = (etdetbitmap.CHANGE_AUTH = "X")
                Case 1
                    eAuth = (etdetbitmap.DISPL_AUTH = "X")
                Case 0
                    eAuth = (etdetbitmap.CHANGE_AUTH = "X" And etdetbitmap.DISPL_AUTH = "X")
            End Select

            BExTrace.TraceLog("Authorization checked: Change = " + CStr(etdetbitmap.CHANGE_AUTH = "X") + "; Display = " + CStr(etdetbitmap.DISPL_AUTH = "X"))

            SetBusyState(False)

            Return True

        End If
    End Function

    ''' <summary>
    ''' True starts the busy indicator under APPPrefix and shows iText in the status bar; False only
    ''' stops the indicator and ignores iText.
    ''' </summary>
    Private Shared Sub SetBusyState(ByVal iBusyFlag As Boolean, Optional ByVal iText As String = "")
        If iBusyFlag = True Then
            BExSBMgr.StartBusy(APPPrefix)
            BExSBMgr.SetStatusBar(BExSBMsg.EnumBEXSBState.H, iText)
        Else
            BExSBMgr.StopBusy(APPPrefix)
        End If

    End Sub

    ''' <summary>
    ''' Determines whether the given name is an InfoObject (characteristic) or a Structure.
    ''' This is possible only starting in SP15, so if the system is below, then this will return
    ''' an empty string.
    ''' </summary>
    ''' <param name="iQueryName">Name of query that will be searched if the given name is connected with a structure.</param>
    ''' <param name="iInfoObjectName">Characteristic name or structure name.</param>
    ''' <returns>Name of the structure or characteristic if the given name is connected with one. An empty string if not.</returns>
    Public Shared Function CheckWhetherIsCharacteristicOrStructure(ByVal iQueryName As String, ByVal iInfoObjectName As String) As String
        Dim InfoObjectName As String
        ' Below SP15 no server call is made and "CHARACTERISTIC" is returned directly.
        If Backend.isMinimumSP15 Then
            Log.Trace.Assert(iQueryName IsNot Nothing, "Infoprovider needs to be provided to determine structures or characteristics.")
            ' Keeps the bare name for the messages below, because the parameter is overwritten
            ' with its XML-wrapped form next.
            InfoObjectName = iInfoObjectName
            ' Example: "ABC" becomes "<bi:characteristic>ABC</bi:characteristic>"; a Nothing name
            ' concatenates as empty, giving an empty element.
            iInfoObjectName = "<bi:characteristic>" & iInfoObjectName & "</bi:characteristic>"

            Dim subrc As Integer
            Dim curView As String
            Dim isMessages As New RSWAD.BICS_PROV_T_MESSAGE
            Dim nlsSymbol As String
            Dim type As String
            Try
                ' "DETERMINE_MEMBER_TYPE" selects the server operation; the answer comes back
                ' through the ByRef type argument, with curView passed to the message display.
                CommunicationFactory.RSWAD.RSWAD_TEMPLATE_SERVICES("DETERMINE_MEMBER_TYPE", Nothing, _
                                                                   iInfoObjectName, Nothing, _
                                                                   iQueryName, curView, type, _
                                                                   subrc, nlsSymbol, isMessages)
                WADRFCMessageDisplay.processRFCResult(isMessages, subrc, curView, "RSWAD_TEMPLATE_SERVICES")
            Catch ex As Exception
                subrc = WADRFCMessageDisplay.ProcessRFCException(ex, subrc, "RSWAD_TEMPLATE_SERVICES")
            End Try

            ' On a non-Unicode stack the returned type may be encoded, so it is decoded before it
            ' is compared.
            If Not CommunicationFactory.SAPConnection.isUnicodeABAPStack Then
                type = WADHTMLEntities.decodeXMLBase64IfRequired(type)
            End If

            If type IsNot Nothing Then
                ' Only exact, case-sensitive matches are returned; any other non-empty answer
                ' shows a message and yields Nothing.
                If type.Equals("CHARACTERISTIC") OrElse type.Equals("STRUCTURE") Then
                    Return type
                Else
                    ' InfoObjectName is Nothing only when the caller passed Nothing, so the
                    ' message asks for a value instead of naming an invalid one.
                    If InfoObjectName Is Nothing Then
                        Message.MsgBox(com.sap.bi.et.wad.wadconst.WADR3Text.WADText("D21", "Please provide a value as characteristic or structure for query '&1'.", iQueryName), MsgBoxStyle.OkOnly, Nothing)
                    Else
                        Message.MsgBox(com.sap.bi.et.wad.wadconst.WADR3Text.WADText("D20", "'&1' is neither a valid characteristic nur structure of query '&2'. Please adjust.", InfoObjectName, iQueryName), MsgBoxStyle.OkOnly, Nothing)
                    End If
                    Return Nothing
                End If
            Else
                ' Nothing to be returned
                Return Nothing
            End If
        Else
            Return "CHARACTERISTIC"
        End If
    End Function

    ''' <summary>
    ''' Returns whatever the server writes into type, or Nothing if it writes nothing; subrc and the
    ''' messages are not examined, and exceptions reach the caller since there is no Try block.
    ''' </summary>
    Public Shared Function GetQueryFromView(ByVal iVIewName As String) As String
        Dim type As String
        Dim subrc As Integer
        Dim isMessages As New RSWAD.BICS_PROV_T_MESSAGE
        Dim nlsSymbol As String
        Const objReq As String = "GET_QUERY_FROM_VIEW"
        CommunicationFactory.RSWAD.RSWAD_TEMPLATE_SERVICES(objReq, "", _
                                                           "", "", _
                                                           iVIewName, "", type, _
                                                           subrc, nlsSymbol, isMessages)
        Return type
    End Function

    ''' <summary>
    ''' Builds a request for a query view object (type "VWQV", view "PR") and delegates to
    ''' GetOpenSaveProperties; only etNodeProperties is exposed to the caller, while the nodes,
    ''' messages and return code stay local.
    ''' </summary>
    Public Shared Function GetViewProperties(ByRef iViewName As String, etNodeProperties As RSOBJS_RFC_INTERFACE.RSOBJS_T_NODE_PROPERTIES) As Boolean

        Dim isParams As New RSOBJS_RFC_INTERFACE.RSOBJS_S_INPUT_PARAMS
        With isParams
            .OBJ_TYPE = "VWQV"
            .OBJ_KEY = iViewName
            .OBJ_VIEW = "PR"
        End With

        Dim isSearchParams As New RSOBJS_RFC_INTERFACE.RSOBJS_S_SEARCH_PARAMS
        Dim itSearchAttributes As New RSOBJS_RFC_INTERFACE.RSOBJS_T_SEARCH_ATTR
        Dim etNodes As New RSOBJS_RFC_INTERFACE.RSOBJS_T_NODES_RFC
        Dim etMessages As New RSOBJS_RFC_INTERFACE.BICS_PROV_T_MESSAGE
        Dim subrc As Integer
        Return GetOpenSaveProperties(isParams, isSearchParams, itSearchAttributes, etNodes, etNodeProperties, etMessages, subrc)
    End Function

    ''' <summary>
    ''' Wrapper for RSOBJS_GET_NODES. Code moved from OpenSave.
    ''' </summary>
    Public Shared Function GetOpenSaveProperties(ByRef isParams As RSOBJS_RFC_INTERFACE.RSOBJS_S_INPUT_PARAMS, _
                                           ByRef isSearchParams As RSOBJS_RFC_INTERFACE.RSOBJS_S_SEARCH_PARAMS, _
                                           ByRef itSearchAttributes As RSOBJS_RFC_INTERFACE.RSOBJS_T_SEARCH_ATTR, _
                                           ByRef etNodes As RSOBJS_RFC_INTERFACE.RSOBJS_T_NODES_RFC, _
                                           ByRef etNodeProperties As RSOBJS_RFC_INTERFACE.RSOBJS_T_NODE_PROPERTIES, _
                                           ByRef etMessages As RSOBJS_RFC_INTERFACE.BICS_PROV_T_MESSAGE, _
                                           ByRef eSubrc As Integer) As Boolean

        ' Results come back through the ByRef tables, and eSubrc carries the server return
        ' code. True when that code is 0.
        CommunicationFactory.RSOBJS_RFC_INTERFACE.RSOBJS_GET_NODES(isParams, isSearchParams, itSearchAttributes, etNodes, etNodeProperties, etMessages, eSubrc)
        Return eSubrc = 0

    End Function


    Public Shared Function CheckQueryProperties(ByVal iQueryNameAsCompId As String, _
                                                ByVal iQueryCompUId As String, _
                                                ByVal ICheckName As Boolean, _
                                                ByVal iReturnDefTp As Boolean, _
                                                ByVal iReturnTxtLg As Boolean, _
                                                ByRef eCompid As String, _
                                                ByRef eCompUId As String, _
                                                ByRef eComponentNotFound As Boolean, _
                                                ByRef eDefTp As String, _
                                                ByRef eInfoCube As String, _
                                                ByRef eTxtLg As String, _
                                                ByRef eSubrc As Integer _
                                                ) As Boolean

        ' All results, including eComponentNotFound and eSubrc, come back through the ByRef
        ' parameters. True when eSubrc is 0.
        CommunicationFactory.RZX0.rszxComponentExist(iQueryNameAsCompId, iQueryCompUId, ICheckName, iReturnDefTp, iReturnTxtLg, eCompid, eCompUId, eComponentNotFound, eDefTp, eInfoCube, eTxtLg, eSubrc)
        Return eSubrc = 0

    End Function

    ''' <summary>
    ''' Picks a URL pattern by help type from the application settings; an empty setting leaves mUrl
    ''' empty and the method returns False without launching. Example: MDITEM with prefix "P\" and
    ''' tag "X" gives "P\item\BI__X.htm".
    ''' </summary>
    Public Shared Function LaunchBIDocu(ByVal iTagName As String, ByVal iType As EnumHelpServiceType) As Boolean
        Dim mLang As String
        Dim mSys As String
        Dim mUrl As String = String.Empty

        Select Case iType
            Case EnumHelpServiceType.HTML
                If PubSettings.AppSettings.HTMLHelpPattern <> String.Empty Then
                    mUrl = PubSettings.AppSettings.HTMLHelpPattern.Replace("%TAGNAME%", iTagName)
                End If

            Case EnumHelpServiceType.MDITEM
                If PubSettings.AppSettings.MDHelpPrefix <> String.Empty Then
                    mUrl = PubSettings.AppSettings.MDHelpPrefix & "item\" & "BI__" & iTagName & ".htm"
                End If

            Case EnumHelpServiceType.PARAM
                If PubSettings.AppSettings.MDHelpPrefix <> String.Empty Then
                    mUrl = PubSettings.AppSettings.MDHelpPrefix & "parameter\" & "BI__" & iTagName & ".htm"
                End If
        End Select

        ' System and Language
        mLang = "EN"
        ' When disconnected, "DEFAULT" and "EN" are used so the placeholders below still expand.
        If CommunicationFactory.Connected Then
            mSys = CommunicationFactory.SAPConnection.BWSystem
            mLang = CommunicationFactory.SAPConnection.BWLanguage
        Else
            mSys = "DEFAULT"
            mLang = "EN"
        End If

        'expand %SYS% and %LANG%
        mUrl = mUrl.Replace("%SYS%", mSys)
        mUrl = mUrl.Replace("%LANG%", mLang)

        If mUrl <> String.Empty Then
            Log.Push("$ Launch BIDoc " & mUrl)
            ' Returns the browser launch result, so True means a launch was attempted and reported
            ' success.
            Return BExURLServices.LaunchWebBrowser(mUrl, 1)
        Else
            Return False
        End If

    End Function

    Public Enum EnumHelpServiceType
        HTML = 1
        MDITEM = 2
        PARAM = 3
    End Enum

    ''' <summary>
    ''' Does nothing while disconnected. The URL comes from GetDocuUrl for the WAD help topic; an
    ''' empty URL shows an error, and a failing Process.Start is logged, not rethrown.
    ''' </summary>
    Public Shared Sub LaunchDisplayHelp(Optional ByVal iHelpId As String = "1A456A3BADC1B315E10000000A114084")
        If CommunicationFactory.Connected Then
            Const iHelpType As BExTopic = BExTopic.WAD_HELP_TOPIC
            Dim iUrl As String
            iUrl = GetDocuUrl(iHelpType, iHelpId, Nothing)
            If iUrl <> String.Empty Then
                Try
                    ' Process.Start hands the URL to the shell, which opens it with the default
                    ' handler.
                    System.Diagnostics.Process.Start(iUrl)
                Catch e As Exception
                    Log.Trace.Exception(e, "WADBackendServices.LaunchDisplayHelp")
                End Try
            Else
                Message.Error(WADR3Text.WADText("X26", "Application Help"), _
                                   WADR3Text.WADText("X22", "Help could not be started, probably installation or configuration problem."))
            End If
        End If

    End Sub

    ''' <summary>Launches metadata editor for the provided object, and passes a flag about whether or not it is read-only.</summary>
    ''' <param name="iTlogoId">ID of the logo. This is the type of the to-be-displayed object and corresponds to the
    ''' object techname used in the Repository metadata. Example: 'WAPP','WINT','WCOM','WTMP'.</param>
    ''' <param name="iObjectId">Name of the to-be-dispayed object.</param>
    ''' <param name="iReadOnly">Flag whether or not the object should be displayed in read-only mode.</param>
    Public Shared Sub LaunchDisplayDocumentation(ByVal iTlogoId As String, ByVal iObjectId As String, Optional ByVal iReadOnly As Boolean = False)
        ' Does nothing while disconnected; the output table and subrc are not examined after the
        ' call.
        If CommunicationFactory.Connected Then
            Dim eBDNLAUNCH As RSZX_EPAR_BDN_LAUNCHTable
            Dim iBDNLAUNCH As New RSZX_IPAR_BDN_LAUNCHTable
            Dim iBDNLAUNCHS As RSZX_IPAR_BDN_LAUNCH

            ' The request table holds a single row describing the object to show.
            iBDNLAUNCHS = CType(iBDNLAUNCH.AddNew, RSZX_IPAR_BDN_LAUNCH)
            iBDNLAUNCHS.TLOGO = iTlogoId
            iBDNLAUNCHS.OBJECT_NAME = iObjectId
            ' Read-only is sent as "X" and editable as a single space.
            iBDNLAUNCHS.READ_ONLY = IIf(iReadOnly, "X", " ")

            Dim subrc As Integer
            State.ServerCall("RZX0.RSZXBDNLAUNCH", Nothing)
            Try
                CommunicationFactory.RZX0.rszxBDNLaunch(iBDNLAUNCH, eBDNLAUNCH, subrc)
            Finally
                State.Free()
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Mirrors the connection state, the same condition that gates the help and documentation
    ''' launchers above.
    ''' </summary>
    Public Shared ReadOnly Property DocumentationEnabled() As Boolean
        Get
            Return CommunicationFactory.Connected()
        End Get
    End Property
End Class
