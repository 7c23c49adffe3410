' Loads, uploads, locks and unlocks 3.x web templates on the BW back end through the RZX2 remote
' functions, and merges back-end information about referenced items and query views into a parsed
' template. Each back-end call follows one pattern: create the parameter tables, fill a single
' import-parameter row, call the function, then hand a nonzero return code to
' CommunicationFactory.HandleSubRc, whose ignore-case flag decides whether the caller stops.
' Loading runs from LoadTemplate35BW through LoadTemplate35IntBW, which builds the template object
' from the first returned row and stores the returned source text in it.
' MergeTemplateBackEndInformationLoadItems collects item and query view ids from the template,
' sends them to the server, and checks the answer, recording problems in a parse error collection
' or in message boxes. The public load, upload and lock-release calls report progress through the
' busy state and the status bar.
Imports System.Xml
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.HelperFunctions
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX2
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.pageobjects

''' <summary>
''' All members are Shared and the class declares no fields, so nothing is kept between calls and
''' callers use it without an instance.
''' </summary>
Public Class WADBackendTemplate35Services

    ''' <summary>
    ''' Loads a template from the SAP-server
    ''' </summary>
    ''' <param name="iTechName">Technical name of template</param>
    ''' <param name="iWithStatus">Optional Flag: status messages with busy state and status bar 'ON' (Default= True)</param>
    ''' <returns>Template</returns>
    ''' <remarks></remarks>
    Public Shared Function LoadTemplate35BW(ByVal iTechName As String, ByVal iEnqueueMode As String, ByVal iTemplateFactory As IWebTemplateFactory, ByVal iTemplateFilePAth As String, Optional ByVal iWithStatus As Boolean = True, Optional ByVal iAsCopy As Boolean = False) As WebTemplate35

        ' The third argument of R3Text fills the &1 placeholder, so the waiting text names the
        ' template being loaded.
        If iWithStatus Then
            SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_LOADING_WEB_TEMPLATE", "Loading Template '&1' ...", iTechName))
        End If
        BExTrace.TraceLog("Loading Template '" & iTechName & "'...")

        ' Passes False for the library flag, so this path always requests a template and never an
        ' item library.
        Dim lTemplate As WebTemplate35 = LoadTemplate35IntBW(iTechName, False, iEnqueueMode, iAsCopy)

        If lTemplate Is Nothing Then
            BExTrace.TraceLog("Loading Template '" & iTechName & "' failed")
        Else
            BExTrace.TraceLog("Loading Template '" & iTechName & "' OK")
        End If

        ' With status output off, only the busy state is reset and the status bar is left alone;
        ' with it on, the busy state stays set and the status bar message below replaces the
        ' waiting text.
        If iWithStatus = False Then
            SetBusyState(False, "")
            Return lTemplate
        End If
        ' A failed load is shown in the error state, while a successful one uses the warning state
        ' with a plain "loaded" message.
        If lTemplate Is Nothing Then
            BExSBMgr.SetStatusBarWAD(BExSBMsg.EnumBEXSBState.bexsbsError, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_TEMPLATE_COULD_NOT_BE_LOADED", "Template could not be loaded"), BExSBMsg.EnumBEXSBFocusBehaviour.bexsbfbDefault)
        Else
            BExSBMgr.SetStatusBarWAD(BExSBMsg.EnumBEXSBState.bexsbsWarning, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_TEMPLATE_LOADED", "Template was loaded."), BExSBMsg.EnumBEXSBFocusBehaviour.bexsbfbDefault)
        End If

        Return lTemplate
    End Function

    ''' <summary>
    ''' Internal method to load 3x-Template OR 3x-Library from backend
    ''' </summary>
    ''' <param name="iTechName">Technical name of template</param>
    ''' <returns>Template or library</returns>
    ''' <remarks></remarks>
    Private Shared Function LoadTemplate35IntBW(ByVal iTechName As String, ByVal iAsLibrary As Boolean, ByVal iEnqueueMode As String, Optional ByVal iAsCopy As Boolean = False) As WebTemplate35
        ' Library loading is not expected on this path; the assertion only fires in debug runs and
        ' does not stop execution.
        Log.Debug.Assert(iAsLibrary = False, "No information provided")

        Dim lTitle As String = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_LOAD_WEB_TEMPLATE", "Load 3x Template")

        Dim lStringContent As String

        Dim ltTemplate As RSZW_TEMPLATETable
        Dim ltBlobdata As RSZW_BLOBDATATable
        Dim ltBlobinfo As RSZW_BLOBINFOTable
        Dim ltItem As RSZW_ITEMTable
        Dim ltItemAttr As RSZW_ITEMATTRTable
        Dim ltBlobdataValue As RSZW_BLOBDATATable
        Dim ltBlobinfovalue As RSZW_BLOBINFOTable
        Dim ltEPar As RSZW_EPAR_TMPLGETTable
        Dim ltIPar As RSZW_IPAR_TMPLGETTable

        Dim lSubRc As Integer

        Dim lSubRcIgnoreCase As Boolean
        lSubRcIgnoreCase = False
        ' The table variables are only declared above, so this call is where they receive their
        ' instances; AddNew on ltIPar below depends on it.
        CommunicationFactory.RZX2.RZX2_TEMPLATE_GET_CreateTables(ltIPar, ltTemplate, ltBlobdata, ltBlobinfo, ltItem, ltItemAttr, ltBlobdataValue, ltBlobinfovalue, ltEPar)
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, lTitle, lSubRcIgnoreCase)
            If lSubRcIgnoreCase = True Then
                Return Nothing
            End If
        End If

        ' The server reads a single import row; flags follow the ABAP convention of "X" for true
        ' and an empty string for false, and blobs are always requested.
        Dim lIObjectTemplate As RSZW_IPAR_TMPLGET = ltIPar.AddNew
        lIObjectTemplate.TMPLID = iTechName
        lIObjectTemplate.FILENAME = lStringContent
        lIObjectTemplate.WITH_BLOBS = "X"
        lIObjectTemplate.ITEMLIB = CStr(IIf(iAsLibrary = True, "X", ""))
        lIObjectTemplate.ENQUEUE_MODE = iEnqueueMode
        lIObjectTemplate.AS_COPY = CStr(IIf(iAsCopy, "X", ""))
        Dim lStringErg As String = String.Empty
        ' Besides filling the tables, the call returns the template's XML/HTML source in
        ' lStringErg, which becomes the document text below.
        CommunicationFactory.RZX2.RZX2_TEMPLATE_GET(lSubRc, lStringErg, ltIPar, ltTemplate, ltBlobdata, ltBlobinfo, ltItem, ltItemAttr, ltBlobdataValue, ltBlobinfovalue, ltEPar)
        ' A nonzero return code goes to HandleSubRc; loading stops with Nothing only when it sets
        ' the ignore-case flag, otherwise the code goes on to check the template table.
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, lTitle, lSubRcIgnoreCase)
            If lSubRcIgnoreCase = True Then
                Return Nothing
            End If
        End If
        ' An empty template table means the server knows no template of that name, so the caller
        ' receives Nothing and reports a failed load.
        If ltTemplate.Count = 0 Then
            Return Nothing
        End If
        ' Only the first returned row is used; CreateTemplateFromRow sets IsNew to False, which
        ' the copy handling below may overwrite.
        Dim lTempl As WebTemplate35 = CreateTemplateFromRow(CType(ltTemplate.Item(0), RSZW_TEMPLATE))
        ' The success code returned here is not checked, so a Nothing template would fail at the
        ' property assignments that follow.
        Call SetXMLHTMLFromString(lTempl, lStringErg, True)
        Dim lRes As Boolean = False
        ' BEKnown marks the template as existing in the back end; ReleaseLocks leaves without any
        ' server call while this flag is False.
        lTempl.BEKnown = True
        ' A template loaded as a copy is marked new, so it is not treated as the stored object it
        ' came from.
        If iAsCopy Then
            lTempl.IsNew = True
        Else
            lTempl.IsNew = False
        End If
        ' Right after loading, the object matches the server version, so it starts unmodified.
        lTempl.IsModified = False

        Return lTempl
    End Function

    ''' <summary>
    ''' Sets Document text to given string
    ''' </summary>
    ''' <param name="iTemplate">Template</param>
    ''' <param name="iString">String with templates xml-html source</param>
    ''' <param name="iSet3xString">Flag: include 3.x Template (Abap-String)</param>
    ''' <returns>Success code</returns>
    ''' <remarks></remarks>
    Private Shared Function SetXMLHTMLFromString(ByVal iTemplate As WebTemplate35, ByVal iString As String, ByVal iSet3xString As Boolean) As Integer
        ' Returns 1 after the text is set and 0 for a null template, in which case nothing
        ' changes.
        Dim rc As Integer = 0
        Log.Debug.Assert(iTemplate IsNot Nothing, "No information provided")
        If iTemplate Is Nothing Then Return 0
        iTemplate.SetDocumentText(iString)
        rc = 1
        Return rc
    End Function

    ''' <summary>
    ''' Fill template with back-end information, especially load contained items and objects
    ''' </summary>
    ''' <param name="iTemplate">Template as IWebTemplate</param>
    ''' <param name="eParseErrColl">Parse error collection</param>
    ''' <returns>Success flag</returns>
    ''' <remarks></remarks>
    Public Shared Function MergeTemplateBackEndInformationLoadItems(ByVal iTemplate As IWebTemplate, ByRef eParseErrColl As Collection) As Boolean

        ' The server is only asked when the template references at least one library item or a
        ' data provider with a technical name; otherwise the result depends only on eParseErrColl.
        If MergeBEHasReferencedObjects(iTemplate) Then
            Dim lTitle As String = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_GET_REFERENCED_OBJECTS", "Read referenced objects")
            ' Marks a server call as running; State.Free below ends it and is reached even when
            ' the call throws, because the exception is caught inside the Try block.
            State.ServerCall("RZX2.RZX2_TEMPLATE_INFO_GET", Nothing)
            Dim ltBlobData As RSZW_BLOBDATATable
            Dim ltBlobInfo As RSZW_BLOBINFOTable
            Dim ltItemAttr As RSZW_ITEMATTRTable
            Dim ltBlobDataValue As RSZW_BLOBDATATable
            Dim ltBlobInfoValue As RSZW_BLOBINFOTable
            Dim ltEPar As RSZW_EPAR_TMPLINFOGETTable
            Dim ltTemplate As RSZW_TEMPLATETable
            Dim ltIPar As RSZW_IPAR_TMPLINFOGETTable

            Dim lSubRc As Integer
            Dim ltItem As RSZW_ITEMTable
            Dim ltQueryView As RSZW_QUERYVIEWTable
            Dim lSubRcIgnorecase As Boolean

            ' Creates the parameter tables; they must exist before AddNew on ltIPar and before
            ' GetReferencedObjects clears and refills the item and query view tables.
            CommunicationFactory.RZX2.RZX2_TEMPLATE_INFO_GET_CreateTables(ltIPar, ltItem, ltQueryView, ltBlobData, ltBlobInfo, ltItemAttr, ltBlobDataValue, ltBlobInfoValue, ltEPar, ltTemplate)
            If lSubRc <> 0 Then
                CommunicationFactory.HandleSubRc(lSubRc, lTitle, lSubRcIgnorecase)
                If lSubRcIgnorecase = True Then
                    Return False
                End If
            End If

            Dim lIObjectTemplate As RSZW_IPAR_TMPLINFOGET = ltIPar.AddNew()
            lIObjectTemplate.TMPLID = iTemplate.TechName
            ' READ_TMPLDATA below becomes "X" only for a non-empty technical name, so a template
            ' whose TechName is "" gets no stored template data back.
            lIObjectTemplate.CHECK_EXISTANCE = "" ' need this so item-style contents are at least taken from BI
            ' Reading Templatedata has to be explicitly demanded 
            lIObjectTemplate.READ_TMPLDATA = CStr(IIf(Len(iTemplate.TechName) > 0, "X", ""))

            ' Fills ltItem and ltQueryView with the ids the server has to check; the same tables
            ' come back filled with the server's answer.
            Call GetReferencedObjects(iTemplate, ltItem, ltQueryView)
            Try
                ' A regular return passes the return code to processRFCResult with a fresh message
                ' object, while an exception is turned into a return code by ProcessRFCException,
                ' so both paths reach the check below with lSubRc set.
                CommunicationFactory.RZX2.RZX2_TEMPLATE_INFO_GET(lSubRc, ltIPar, ltItem, ltQueryView, ltBlobData, ltBlobInfo, ltItemAttr, ltBlobDataValue, ltBlobInfoValue, ltEPar, ltTemplate)
                Dim lMsg As New BICS_PROV_T_MESSAGE
                Call WADRFCMessageDisplay.processRFCResult(lMsg, lSubRc, "", "RZX2_TEMPLATE_INFO_GET")
            Catch ex As Exception
                lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RZX2_TEMPLATE_INFO_GET")

            End Try
            State.Free()
            ' The same return-code pattern as for loading: the merge only ends with False when
            ' HandleSubRc sets the ignore-case flag.
            If lSubRc <> 0 Then
                CommunicationFactory.HandleSubRc(lSubRc, lTitle, lSubRcIgnorecase)
                If lSubRcIgnorecase = True Then
                    Return False
                End If
            End If

            ' The answer is applied in this order: blobs, property item, item tags, then data
            ' providers; every step adds its problems to the same collection.
            Call SetTemplateBlobs(iTemplate, ltBlobInfo, ltBlobData, eParseErrColl)

            Call MergeBESetTemplateProps(iTemplate, ltItem, ltItemAttr, ltBlobInfoValue, ltBlobDataValue, eParseErrColl)

            Call MergeBESetTemplateItems(iTemplate, ltItem, ltItemAttr, ltBlobInfoValue, ltBlobDataValue, eParseErrColl)

            Call MergeBESetTemplateQueryViews(iTemplate, ltQueryView, eParseErrColl)

        End If

        ' False whenever the collection holds any entry, including entries present before this
        ' call; with no collection the result is True even if message boxes were shown. Example:
        ' two items missing on the server with a collection given give Count 2 and False.
        If eParseErrColl IsNot Nothing Then
            If eParseErrColl.Count > 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks every item tag against the item rows the server returned and reports each tag whose
    ''' library item cannot be resolved.
    ''' </summary>
    Private Shared Sub MergeBESetTemplateItems(ByVal iTemplate As IWebTemplate, ByVal itItem As RSZW_ITEMTable, ByVal itItemAttr As RSZW_ITEMATTRTable, ByVal itItemBlobInfo As RSZW_BLOBINFOTable, ByVal itItemBlobData As RSZW_BLOBDATATable, ByRef eParseErrColl As Collection)

        Dim lCurrent As ParseErrorMsg
        Dim lItemId As String
        For Each lItemTag As XmlElement In iTemplate.ItemTags

            Dim lWebLibItem As XmlElement = WebItemTag.LibItem(lItemTag)
            ' Reset for each tag, so a tag without a library item is looked up with "" instead of
            ' the previous tag's id.
            lItemId = ""
            If lWebLibItem IsNot Nothing Then
                lItemId = WebLibItem.TechName(lWebLibItem)
            End If

            ' Nothing when the id is not among the returned rows or WebLibItemFactory has no
            ' library item of that name.
            Dim lItem As XmlElement = MergeBEGetItemFromTables(lItemId, itItem, itItemAttr, itItemBlobInfo, itItemBlobData)

            If lItem Is Nothing Then
                Dim lErrTextHead As String = WADR3Text.R3Text("ID_DLG_PUB_MSG_INCONSISTENCY_IN_HTML_SOURCE", "Inconsistency in HTML source: ")
                Dim lErrString As String = WADR3Text.R3Text("ID_DLG_PUB_MSG_ITEM_NOT_EXISTS_OR_INVALID_CLASS", "Item '&1' does not exist or has invalid class.", lItemId) & " " & WADR3Text.R3Text("ID_DLG_PUB_MSG_TAG_IS_REMOVED", "Tag is removed ...")
                ' Without a collection each bad tag opens its own modal message box; with one, the
                ' error is recorded instead, and its details get the "when accepting changes"
                ' suffix.
                If eParseErrColl Is Nothing Then
                    Message.MsgBox(lErrTextHead & vbNewLine & lErrString, MsgBoxStyle.Exclamation, Nothing)
                Else
                    lCurrent = New ParseErrorMsg
                    lCurrent.ErrorText = lErrTextHead
                    lCurrent.ErrorDetails = lErrString & WADR3Text.R3Text("ID_WP_ERR_WHEN_ACCPTING_CHANGES", ", when accepting changes")
                    lCurrent.ErrorType = ParseErrorMsg.EnumHTMLEditErrType.eBWObjTag
                    eParseErrColl.Add(lCurrent, Nothing, Nothing, Nothing)
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Exits at once when the template has no property tag; otherwise resolves the property tag's
    ''' library item against the returned tables in the same way as ordinary item tags.
    ''' </summary>
    Private Shared Sub MergeBESetTemplateProps(ByVal iTemplate As IWebTemplate, ByVal itItem As RSZW_ITEMTable, ByVal itItemAttr As RSZW_ITEMATTRTable, ByVal itItemBlobInfo As RSZW_BLOBINFOTable, ByVal itItemBlobData As RSZW_BLOBDATATable, ByRef eParseErrColl As Collection)
        Dim lPropertyItemTag As XmlElement = iTemplate.PropertyTagNode
        If lPropertyItemTag Is Nothing Then Exit Sub
        ' get props item-tag object
        Dim lItemId As String
        Dim lItem As XmlElement
        lItemId = WebLibItem.TechName(WebItemTag.LibItem(lPropertyItemTag))

        ' get the item from the itTables
        lItem = MergeBEGetItemFromTables((WebLibItem.TechName(WebItemTag.LibItem(lPropertyItemTag))), itItem, itItemAttr, itItemBlobInfo, itItemBlobData)


    End Sub

    ''' <summary>
    ''' Runs three checks per data provider: a missing ID, an external-data provider without
    ''' technical name, and a technical name the server did not return as a query view.
    ''' </summary>
    Private Shared Sub MergeBESetTemplateQueryViews(ByVal iTemplate As IWebTemplate, ByVal itQueryView As RSZW_QUERYVIEWTable, ByRef eParseErrColl As Collection)
        Dim lCurrent As ParseErrorMsg
        Dim lErrorTextHead As String
        Dim lErrorString As String
        For Each lDP As IWebDataProvider In iTemplate.DataProvider
            With lDP
                ' A provider without ID is only reported; it is neither cleared nor checked
                ' further.
                If Len(.ID) = 0 Then
                    lErrorTextHead = WADR3Text.R3Text("ID_DLG_PUB_MSG_INCONSISTENCY_IN_HTML_SOURCE", "Inconsistency in HTML source: ")
                    lErrorString = WADR3Text.R3Text("ID_DLG_PUB_MSG_DATAPROVIDER_NAME_IS_MISSING", "Data provider name is missing.")
                    If eParseErrColl Is Nothing Then
                        Message.MsgBox(lErrorTextHead & vbNewLine & lErrorString, MsgBoxStyle.Exclamation, Nothing)
                    Else
                        lCurrent = New ParseErrorMsg
                        lCurrent.ErrorText = lErrorTextHead
                        lCurrent.ErrorDetails = lErrorString
                        lCurrent.ErrorType = ParseErrorMsg.EnumHTMLEditErrType.eBWObjTag
                        eParseErrColl.Add(lCurrent, Nothing, Nothing, Nothing)
                    End If
                Else
                    ' A provider with no technical name is reset with Clear before the
                    ' external-data check below reads its state.
                    If Len(.TechnicalName) = 0 Then
                        .Clear()
                    End If
                    ' External data needs a technical name, so this case is reported and the
                    ' provider is cleared again.
                    If (.InitialStateType = WADConst.IWebDataProvider.EnumDataDPInitialStateType.evtExternalData) And (Len(.TechnicalName) = 0) Then
                        lErrorTextHead = WADR3Text.R3Text("ID_DLG_PUB_MSG_INCONSISTENCY_IN_HTML_SOURCE", "Inconsistency in HTML source: ")
                        lErrorString = WADR3Text.R3Text("ID_DLG_PUB_MSG_INFOCUBE_NAME_IS_MISSING", "Infocube name is missing.")
                        If eParseErrColl Is Nothing Then
                            Message.MsgBox(lErrorTextHead & vbNewLine & lErrorString, MsgBoxStyle.Exclamation, Nothing)
                        Else
                            lCurrent = New ParseErrorMsg
                            lCurrent.ErrorText = lErrorTextHead
                            lCurrent.ErrorDetails = lErrorString
                            lCurrent.ErrorType = ParseErrorMsg.EnumHTMLEditErrType.eBWObjTag
                            eParseErrColl.Add(lCurrent, Nothing, Nothing, Nothing)
                        End If
                        .Clear()
                    End If
                    ' TechnicalName is read again here, after any Clear above. Example: provider
                    ' technical name "Q1" while the server returned only "Q2" gives "Query/View
                    ' 'Q1' does not exist." and the provider is cleared.
                    If (Len(.TechnicalName) > 0) Then
                        If Not GetViewFromTables(lDP, .TechnicalName, itQueryView, True) Then
                            lErrorTextHead = WADR3Text.R3Text("ID_DLG_PUB_MSG_INCONSISTENCY_IN_HTML_SOURCE", "Inconsistency in HTML source: ")
                            lErrorString = WADR3Text.R3Text("ID_DLG_PUB_MSG_QUERY_OR_VIEW_NOT_EXISTS", "Query/View '&1' does not exist.", .TechnicalName)
                            If eParseErrColl Is Nothing Then
                                Message.MsgBox(lErrorTextHead & vbNewLine & lErrorString, MsgBoxStyle.Exclamation, Nothing)
                            Else
                                lCurrent = New ParseErrorMsg
                                lCurrent.ErrorText = lErrorTextHead
                                lCurrent.ErrorDetails = lErrorString
                                lCurrent.ErrorType = ParseErrorMsg.EnumHTMLEditErrType.eBWObjTag
                                eParseErrColl.Add(lCurrent, Nothing, Nothing, Nothing)
                            End If
                            .Clear()
                        End If
                    End If
                End If
            End With
        Next
    End Sub


    ''' <summary>
    ''' Clears both tables first, so ids from an earlier request do not remain in them.
    ''' </summary>
    Private Shared Sub GetReferencedObjects(ByVal iTemplate As IWebTemplate, ByVal ctItem As RSZW_ITEMTable, ByVal ctQueryView As RSZW_QUERYVIEWTable)
        ctItem.Clear()
        ctQueryView.Clear()
        ' does template contain items or properties item
        ' get the items from the template; get the items from the library
        Dim lTag As XmlElement
        Dim lItem As RSZW_ITEM
        Dim lQueryView As RSZW_QUERYVIEW
        Dim ltLibItem As XmlElement
        ' One row per item tag that has a library item; two tags with the same library item
        ' produce two rows with the same ITEMID.
        For Each lTag In iTemplate.ItemTags
            ltLibItem = WebItemTag.LibItem(lTag)
            ' item could be property item
            If ltLibItem IsNot Nothing Then
                lItem = ctItem.AddNew
                lItem.ITEMID = WebLibItem.TechName(ltLibItem)
            End If
        Next
        ' Only providers whose view is not yet initialized and that have a technical name are
        ' sent; that name fills both QUERYVIEWID and INFOCUBE.
        For Each lDP As IWebDataProvider In iTemplate.DataProvider
            If Not lDP.ViewIsInitialized Then
                ' construct query view accordingly
                With lDP
                    If Len(.TechnicalName) > 0 Then
                        lQueryView = ctQueryView.AddNew
                        lQueryView.QUERYVIEWID = .TechnicalName
                        lQueryView.INFOCUBE = .TechnicalName
                    End If
                End With
            End If
        Next
    End Sub

    Private Shared Function GetViewFromTables(ByVal iDP As IWebDataProvider, _
                                          ByVal iQueryViewId As String, _
                                          ByVal itQueryView As RSZW_QUERYVIEWTable, _
                                          ByVal iTechNameOnly As Boolean) As Boolean
        ' Linear search on QUERYVIEWID that returns True on the first match; when no row matches,
        ' the function ends without Return and yields the Boolean default False.
        For Each lQueryView As RSZW_QUERYVIEW In itQueryView
            If lQueryView.QUERYVIEWID = iQueryViewId Then Return True
        Next
    End Function

    Private Shared Function MergeBEGetItemFromTables(ByVal iItemId As String, _
                                          ByVal itItem As RSZW_ITEMTable, _
                                          ByVal itItemAttr As RSZW_ITEMATTRTable, _
                                          ByVal itItemBlobInfo As RSZW_BLOBINFOTable, _
                                          ByVal itItemBlobData As RSZW_BLOBDATATable) As XmlElement

        ' Rows are scanned in order; a matching row whose name WebLibItemFactory does not know
        ' lets the scan go on, and when nothing is found the function returns the default Nothing.
        For Each lItem As RSZW_ITEM In itItem
            If lItem.ITEMID = iItemId Then
                Dim lLibItem As WebLibItem = WebLibItemFactory.FindWebLibItemByTechName(iItemId)
                If lLibItem IsNot Nothing Then Return lLibItem.pNode
            End If
        Next
    End Function

    ''' <summary>
    ''' Set contents of bloblinfo and blobdata to template
    ''' </summary>
    ''' <param name="iTemplate">Template as IWebTemplate</param>
    ''' <param name="etBlobInfo">Bloblinfo table</param>
    ''' <param name="etBlobdata">Blobdata table</param>
    ''' <param name="eParseErrColl">Parse error collection</param>
    ''' <remarks></remarks>
    Private Shared Sub SetTemplateBlobs(ByVal iTemplate As IWebTemplate, ByVal etBlobInfo As RSZW_BLOBINFOTable, ByVal etBlobdata As RSZW_BLOBDATATable, ByRef eParseErrColl As Collection)
        ' Either table being Nothing adds a warning-type entry, but only when a collection was
        ' given; with no collection the case passes silently.
        If etBlobInfo Is Nothing Or etBlobdata Is Nothing Then
            If eParseErrColl IsNot Nothing Then
                Dim lErrorMsg As New ParseErrorMsg
                lErrorMsg.ErrorText = WADR3Text.R3Text("ID_WP_ERR_NO_BLOBINFO_DATA", "No BlobInfo/BlobData available.")
                lErrorMsg.ErrorType = ParseErrorMsg.EnumHTMLEditErrType.eWarning
                eParseErrColl.Add(lErrorMsg, Nothing, Nothing, Nothing)
            End If
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' True when any item tag has a library item or any data provider has a technical name; the
    ''' loops keep running after the first hit, which does not change the result.
    ''' </summary>
    Private Shared Function MergeBEHasReferencedObjects(ByVal iTemplate As IWebTemplate) As Boolean
        Dim lHasRefObjects As Boolean = False
        For Each lTag As XmlElement In iTemplate.ItemTags
            If WebItemTag.LibItem(lTag) IsNot Nothing Then lHasRefObjects = True
        Next
        For Each lDP As IWebDataProvider In iTemplate.DataProvider
            If Len(lDP.TechnicalName) > 0 Then lHasRefObjects = True
        Next
        Return lHasRefObjects
    End Function

    ''' <summary>
    ''' Constructs object of type IWebTemplate from an 3.x-Template
    ''' with no information from backend.
    ''' This must be done before any action is processed on an
    ''' exisiting template
    ''' </summary>
    ''' <param name="iRow">Template from backend tabel</param>
    ''' <returns>New object of type IWebTemplate</returns>
    ''' <remarks></remarks>
    Friend Shared Function CreateTemplateFromRow(ByVal iRow As RSZW_TEMPLATE) As WebTemplate35
        ' Only the exact value "X" marks an item library; "" or " " give an ordinary template.
        Dim lIsItemLib As Boolean
        lIsItemLib = (iRow.ITEMLIB = "X")

        Dim lLib As WebTemplate35
        Dim lTechName As String = iRow.TMPLID
        Dim lText As String = iRow.TEXT
        ' The new object carries only the row's technical name and text; its document text is set
        ' separately, e.g. by SetXMLHTMLFromString.
        lLib = WebTemplate35.CreateNewTemplate(False, lTechName, lText)
        lLib.IsNew = False
        lLib.IsItemLib = lIsItemLib

        Return lLib
    End Function


    ''' <summary>
    ''' Uploads template inclusive blobs to the BW server with dialogs
    ''' </summary>
    ''' <param name="iFullFileName">Name of the file the template is saved to</param>
    ''' <param name="iTSC">Template save context with information about</param>
    ''' <returns>Success flag</returns>
    ''' <remarks></remarks>
    Public Shared Function UploadTemplate35(ByVal iFullFileName As String, ByVal iTSC As WADObjectSaveContext) As Boolean
        ' Takes overwrite flag, technical name, text, role and node from the save context and
        ' leaves status output on by default.
        Return UploadTemplate35(iTSC.Overwrite, iTSC.TechName, iTSC.Text, iTSC.Role, iTSC.Node, iFullFileName)
    End Function

    ''' <summary>
    ''' Uploads template inclusive blobs to the BW server
    ''' </summary>
    ''' <param name="iOverwrite">Flag overwrite object if it already exists</param>
    ''' <param name="iTechName">Technical name of template</param>
    ''' <param name="iText">Template desription</param>
    ''' <param name="iRole">Role</param>
    ''' <param name="iNode">Node</param>
    ''' <param name="iFileName">File containg template data</param>
    ''' <param name="iWithStatus">Optional Flag: status messages with busy state and status bar 'ON' (Default= True)</param>
    ''' <returns>Success flag</returns>
    ''' <remarks></remarks>
    Friend Shared Function UploadTemplate35(ByVal iOverwrite As Boolean, ByVal iTechName As String, ByVal iText As String, ByVal iRole As String, ByVal iNode As String, ByVal iFilename As String, Optional ByVal iWithStatus As Boolean = True) As Boolean


        ' Unlike loading, the busy state is switched on even when iWithStatus is False; the branch
        ' below switches it off only in that case.
        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_UPLOADING_TEMPLATE", "Uploading template '&1' as file to server...", iTechName))

        BExTrace.TraceLog("Uploading Template '" & iTechName & "'...")

        Dim lSuccess As Boolean = UploadTemplate35Int(iOverwrite, iTechName, iText, iRole, iNode, iFilename)

        If lSuccess = False Then
            BExTrace.TraceLog("Uploading Template '" & iTechName & "' failed")
        Else
            BExTrace.TraceLog("Uploading Template '" & iTechName & "' OK")
        End If

        ' With status output on, the busy state stays set and the status bar shows an error or
        ' warning message matching the result.
        If iWithStatus = False Then
            SetBusyState(False, "")
        ElseIf lSuccess = False Then
            BExSBMgr.SetStatusBarWAD(BExSBMsg.EnumBEXSBState.bexsbsError, WADR3Text.R3Text("ID_DLG_PUB_STATUS_TEMPLATE_COULD_NOTBE_UPLOADED", "Template could not be uploaded as file to server"), BExSBMsg.EnumBEXSBFocusBehaviour.bexsbfbDefault)
        Else
            BExSBMgr.SetStatusBarWAD(BExSBMsg.EnumBEXSBState.bexsbsWarning, WADR3Text.R3Text("ID_DLG_PUB_STATUS_UPLOADED_TEMPLATE", "Template was uploaded as file to server."), BExSBMsg.EnumBEXSBFocusBehaviour.bexsbfbDefault)
        End If

        Return lSuccess
    End Function


    ''' <summary>
    ''' Construct template filename from template name and it path.
    ''' </summary>
    ''' <param name="iTechName">Template technical name</param>
    ''' <param name="iTemplateFilePath">File path to template located</param>
    ''' <returns>File name with path</returns>
    ''' <remarks></remarks>
    Private Overloads Shared Function ConstructTemplateFilename(ByVal iTechName As String, ByVal iTemplateFilePath As String) As String
        ' Plain concatenation, so the path must end with a separator: "dir\" and "T1" give
        ' "dir\T1.htm", while "dir" would give "dirT1.htm".
        Return iTemplateFilePath & iTechName & ".htm"
    End Function

    Private Shared Function UploadTemplate35Int(ByVal iOverwrite As Boolean, ByVal iTechName As String, ByVal iTxtLG As String, ByVal iRole As String, ByVal iNode As String, ByVal iFullFilename As String) As Boolean

        Dim ltBlobData As RSZW_BLOBDATATable
        Dim ltBlobInfo As RSZW_BLOBINFOTable
        Dim ltTemplate As RSZW_TEMPLATETable
        Dim ltEpar As RSZW_EPAR_TMPLSETTable
        Dim ltIPar As RSZW_IPAR_TMPLSETTable

        Dim lSubRcIgnoreCase As Boolean
        Dim lSubRc As Integer

        ' Nothing returned from a Boolean function becomes False, so an empty file name counts as
        ' a failed upload.
        If iFullFilename = String.Empty Then
            Return Nothing
        End If
        Log.Debug.Assert(Not GlobalConst.TrueWAD70, "No information provided")

        Log.Debug.Fail("NYI")
        Dim lModules(0) As String
        Dim lTitle As String = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_SAVE_TEMPLATE", "Save Template")

        ' Creates the import, blob, template and export tables that the RZX2_TEMPLATE_SET call
        ' below expects.
        CommunicationFactory.RZX2.RZX2_TEMPLATE_SET_CreateTables(ltIPar, ltBlobData, ltBlobInfo, ltTemplate, ltEpar)
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, lTitle, lSubRcIgnoreCase)
            If lSubRcIgnoreCase = True Then
                Return Nothing
            End If
        End If

        Dim lIObjectTemplate As RSZW_IPAR_TMPLSET = ltIPar.AddNew()
        lIObjectTemplate.TMPLID = iTechName
        lIObjectTemplate.FILENAME = iFullFilename
        ' IS_NEW uses a space for false: " " when overwriting an existing template, "X" when the
        ' object must be new.
        If iOverwrite Then
            lIObjectTemplate.IS_NEW = " "
        Else
            lIObjectTemplate.IS_NEW = HelperFunctions.IIfString(iOverwrite = False, "X", " ")
        End If

        ' Role and node are sent as a single space when empty or Nothing, never as an empty
        ' string.
        lIObjectTemplate.ROLE = SafeR3String(iRole)
        lIObjectTemplate.NODE = SafeR3String(iNode)
        lIObjectTemplate.DEQUEUE_MODE = " "
        If lIObjectTemplate.DEQUEUE_MODE = String.Empty Then
            lIObjectTemplate.DEQUEUE_MODE = " "
        End If
        lIObjectTemplate.SAVEROLEREFONLY = HelperFunctions.IIfString(False, "X", " ")
        lIObjectTemplate.ENQUEUE_MODE = " "

        ' The template row carries name and description; the library flag is always " " because
        ' the first argument of IIfString is the constant False.
        Dim lTemplate As RSZW_TEMPLATE = ltTemplate.AddNew()
        lTemplate.TMPLID = iTechName
        lTemplate.TEXT = iTxtLG
        lTemplate.TYPE = "00"
        lTemplate.ITEMLIB = HelperFunctions.IIfString(False, "X", " ")
        lTemplate.VARIABLESCREEN = " "
        lTemplate.STATELESS = " "


        ' always include blobs
        If CommunicationFactory.SAPConnection.ServerVersion < "30A03" Then
            If SAPGUI2front() = False Then
                Return False
            End If
        End If
        ' The whole file content is read into one string and sent together with the template
        ' tables.
        Dim lFilenBlobs As String = BExFileServices.FileToStringFN(iFullFilename)
        CommunicationFactory.RZX2.RZX2_TEMPLATE_SET(lFilenBlobs, lSubRc, ltIPar, ltBlobData, ltBlobInfo, ltTemplate, ltEpar)
        If CommunicationFactory.SAPConnection.ServerVersion < "30A03" Then
            SAPGUI2invisible()
        End If

        ' A nonzero return code only fails the upload when HandleSubRc sets the ignore-case flag;
        ' otherwise True is returned.
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, lTitle, lSubRcIgnoreCase)
            If lSubRcIgnoreCase = True Then
                Return Nothing
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Lock a template on BI server
    ''' </summary>
    ''' <param name="iTemplateName">Name of template</param>
    ''' <param name="iLockType">Mode of lock</param>
    ''' <returns>True if a lock was placed</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function TemplateIsLocked(ByVal iTemplateName As String, ByVal iLockType As String) As Boolean
        ' Probes the lock by trying to set one: an enqueue that fails means someone else holds it,
        ' and one that succeeds is released again straight away, so the probe leaves no lock
        ' behind. Returns True for "locked", not for "lock placed".
        Dim ltObjEnq As RSZW_IPAR_OBJENQUEUETable
        Dim lIObjEnq As RSZW_IPAR_OBJENQUEUE
        Dim lSubRc As Integer

        ' Uses the same object type "HT" and object id as the dequeue below and as ReleaseLocks,
        ' so both calls address the same lock entry.
        CommunicationFactory.RZX2.RZX2_OBJECT_ENQUEUE_CreateTables(ltObjEnq)
        lIObjEnq = ltObjEnq.AddNew
        lIObjEnq.ENQUEUE_MODE = iLockType
        lIObjEnq.OBJTYPE = "HT"
        lIObjEnq.OBJID = iTemplateName

        State.ServerCall("RZX2.RZX2_OBJECT_ENQUEUE", Nothing)
        CommunicationFactory.RZX2.RZX2_OBJECT_ENQUEUE(lSubRc, ltObjEnq)
        State.Free()


        ' Object is already locked by another user
        If lSubRc <> 0 Then
            Return True
        End If

        Dim ltObjDeq As RSZW_IPAR_OBJDEQUEUETable
        Dim lIObjDeq As RSZW_IPAR_OBJDEQUEUE

        CommunicationFactory.RZX2.RZX2_OBJECT_DEQUEUE_CreateTables(ltObjDeq)
        lIObjDeq = ltObjDeq.AddNew
        lIObjDeq.DEQUEUE_MODE = iLockType
        lIObjDeq.OBJTYPE = "HT"
        lIObjDeq.OBJID = iTemplateName

        State.ServerCall("RZX2.RZX2_OBJECT_DEQUEUE", Nothing)
        CommunicationFactory.RZX2.RZX2_OBJECT_DEQUEUE(lSubRc, ltObjDeq)
        State.Free()

        ' A failed release of the probe lock is only traced; the function still reports the
        ' template as unlocked.
        If lSubRc <> 0 Then
            Log.Trace.Fail("why can the lock not be released anymore?")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Removes this session's lock on the template in the back end, guarded so that no call is made
    ''' for templates unknown to the back end or without a connection.
    ''' </summary>
    Public Shared Sub ReleaseLocks(ByVal iTemplate As WebTemplate35, ByVal iLockType As String)
        ' --- if template not in back-end there can be no locks on links
        ' ---------------------------------------------------------------
        ' --- delete lock entries in backend, call may fail, but
        ' --- application will not take care of it now (IDES no locking)
        ' -------------------------------------------------------------
        ' --- delete locks on objects in iLocks2Release

        If Not iTemplate.BEKnown Then Exit Sub
        If Not CommunicationFactory.Connected Then Exit Sub

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_RELEASING_LOCKS", "Releasing locks ..."))

        Dim ltDeq As RSZW_IPAR_OBJDEQUEUETable
        Dim lIDeq As RSZW_IPAR_OBJDEQUEUE
        Dim lSubRc As Integer
        Dim lSubRcIgnoreCase As Boolean
        Dim lTitle As String = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_UNLOCK_OBJECT", "Unlock Object")
        ' The ServerCall/Free pair here wraps only the table creation; the actual dequeue below
        ' gets its own pair.
        State.ServerCall("RZX2.RZX2_OBJECT_DEQUEUE", Nothing)
        CommunicationFactory.RZX2.RZX2_OBJECT_DEQUEUE_CreateTables(ltDeq)
        State.Free()

        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, lTitle, lSubRcIgnoreCase)
            If lSubRcIgnoreCase = True Then GoTo SkipLock
        End If
        ' One dequeue row for the template, with object type "HT" and the lock mode given by the
        ' caller.
        lIDeq = ltDeq.AddNew
        lIDeq.OBJID = iTemplate.TechName
        lIDeq.OBJTYPE = "HT"
        lIDeq.DEQUEUE_MODE = iLockType

        State.ServerCall("RZX2.RZX2_OBJECT_DEQUEUE", Nothing)
        CommunicationFactory.RZX2.RZX2_OBJECT_DEQUEUE(lSubRc, ltDeq)
        State.Free()

        ' A nonzero return code that HandleSubRc does not flag falls through to the success
        ' message below.
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, lTitle, lSubRcIgnoreCase)
            If lSubRcIgnoreCase = True Then GoTo SkipLock
        End If

        ' The success path exits here and leaves the busy state on; only the SkipLock path below
        ' switches it off.
        BExSBMgr.SetStatusBarWAD(BExSBMsg.EnumBEXSBState.bexsbsWarning, WADR3Text.R3Text("ID_DLG_PUB_STATUS_LOCKS_RELEASED", "Locks were released."), BExSBMsg.EnumBEXSBFocusBehaviour.bexsbfbDefault)
        Exit Sub

' Reached only when HandleSubRc asks to ignore a failure; the busy state ends without any status
' bar message.
SkipLock:      ' --- release objects on server
        SetBusyState(False, "")


    End Sub

    ''' <summary>
    ''' Busy state is started and stopped under the application prefix; when switching it off, iText
    ''' is not used.
    ''' </summary>
    Private Shared Sub SetBusyState(ByVal iBusyFlag As Boolean, Optional ByVal iText As String = "")
        If iBusyFlag = True Then
            BExSBMgr.StartBusy(BExTrace.APPPrefix)
            BExSBMgr.SetStatusBar(BExSBMsg.EnumBEXSBState.bexsbsWaiting, iText)
        Else
            BExSBMgr.StopBusy(BExTrace.APPPrefix)
        End If
    End Sub

    ''' <summary>
    ''' Asks Windows through SystemParametersInfo with the foreground lock timeout action, then has
    ''' the server make the SAP GUI visible via RSAH_ENSURE_GUI_VISIBLE with "X"; the Windows return
    ''' code is not checked and the function always returns True.
    ''' </summary>
    Public Overloads Shared Function SAPGUI2front() As Boolean
        ' only true if 'Switchback to back-front'-branch is active
        Dim SPI_SETFOREGROUNDLOCKTIMEOUT As Integer = &H2001
        Dim lUiParam As Integer = 0
        Dim rc As Integer
        Dim lPvParam As Integer = 0
        rc = GlobFuncDef.SystemParametersInfo(SPI_SETFOREGROUNDLOCKTIMEOUT, lUiParam, lPvParam, 0)
        CommunicationFactory.RSAH().RSAH_ENSURE_GUI_VISIBLE("X")

        SAPGUI2front = True
    End Function

    ''' <summary>
    ''' Counterpart of SAPGUI2front: RSAH_ENSURE_GUI_VISIBLE with a single space as the flag value
    ''' hides the SAP GUI again; always returns True.
    ''' </summary>
    Private Shared Function SAPGUI2invisible() As Boolean
        ' only true if 'Switchback to back-front'-branch is active
        Dim lInvisible As New FixedLengthString(1)
        lInvisible.Value = " "
        CommunicationFactory.RSAH().RSAH_ENSURE_GUI_VISIBLE((" "))
        Return True
    End Function

    ''' <summary>
    ''' Turns Nothing or "" into a single space so the field is sent as an ABAP blank, e.g. ""
    ''' becomes " " while "R1" stays unchanged.
    ''' </summary>
    Private Shared Function SafeR3String(ByVal iStr As String) As String
        If ((iStr Is Nothing) OrElse (iStr = String.Empty)) Then
            Return " "
        Else
            Return iStr
        End If
    End Function

End Class
