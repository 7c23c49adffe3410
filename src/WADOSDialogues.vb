' Wraps the open/save service provider and the Windows Forms file dialogs behind shared functions
' that show a modal dialog and return the chosen object's technical name, text or file name
' through ByRef parameters. Most object dialogs first make sure a backend connection exists,
' through InitRfcConnection or CommunicationFactory. They then call the lazily created
' IOpenSaveService provider, with State.DialogStart and State.Free around the modal call. Service
' exceptions are logged and turned into a Nothing result, which callers map to False or Nothing,
' so a failed dialog looks the same to them as a cancelled one. Registry settings can route object
' types to an alternative dialog instead of the service, and a shared use-list dialog and an
' options table are kept across calls.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports System.drawing

Imports com.sap.bi.et.BExOpenSaveServices

Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.BExSAPConnection
Imports com.sap.bi.et.communication.CommunicationFactory

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExGlobal
Imports com.sap.bi.et.common.BExGeneratedMessageServices
Imports com.sap.bi.et.common.BExMsg
Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.common.BExOH.BExOHdtsOpenHistory
Imports com.sap.bi.et.common.BExRegistryServices

Imports com.sap.bi.et.common.CACommonGuiServices

Imports com.sap.bi.et.wad.WADBackend.WADBackendUIServices

Imports com.sap.bi.et.wad.wadconst.WADR3Text

Imports com.sap.bi.et.wad.wadconst.GlobalConst
Imports com.sap.bi.et.wad.conv
Public Class WADOSDialogues

    ''' <summary>
    ''' Backing field of the UseListDialog property; it is created on first access and then reused
    ''' by every ShowUseList call.
    ''' </summary>
    Protected Shared sUseListDialog As UseListDialog

    ''' <summary>
    ''' These numbers can come from the registry through OpenDialogMode, so they must stay fixed; no
    ''' member has the value 2, and a registry value that matches no member reaches no Case in
    ''' OpenSimpleObject, which then returns False.
    ''' </summary>
    Private Enum WADOpenDialogMode
        OpenSaveService = 0
        Alternative = 1
        OpenSavePostCorrection = 3
    End Enum

    '	Name:		ID_BExOSDLG_TreeID
    '	Kontext:	linklist
    '	Englisch:	Tree to be selected
    '	Deutsch:	Anzuzeigender Kasten
    '	Value:		1
    '2001-09-05: 1 : CC_TREE_WB	: Arbeitsmappen
    '2001-09-05: 2 : CC_TREE_QU	: Abfragen
    '	Value:		3
    '2001-09-05: 3 : CC_TREE_AS	: Ausnahmen
    Private Const cTreeWorkbook As Byte = 1
    ''' <summary>
    ''' Tree IDs also serve as the keys of sOptionsList in optionsListAdd, so each must be unique or
    ''' a later entry replaces an earlier one.
    ''' </summary>
    Private Const cTreeQuery As Byte = 2
    Private Const cTreeAlert As Byte = 3

    ''' <summary>
    ''' Icon IDs stored in the OptionList entries that InitOpenSaveDlg20B builds, one per tree.
    ''' </summary>
    Private Const cIconWorkbook As Int16 = 686
    Private Const cIconQuery As Int16 = 245
    Private Const cIconAlert As Int16 = 820

    '		Name:		ID_BExOSDLG_GUIDColIndex
    '		Kontext:	linklist
    '		Englisch:	GUID Column Index in the result set dataset
    '		Value:		3
    '		Value:		18
    '		Value:		18
    Private Const cGUIDWorkbook As Byte = 3
    ''' <summary>
    ''' The query and alert trees share one GUID column position, while workbooks use a different
    ''' one.
    ''' </summary>
    Private Const cGUIDQuery As Byte = 18
    Private Const cGUIDAlert As Byte = 18

    Private Shared sGLobalData As BExGlobal

    ''' <summary>
    ''' Cached provider returned by IOpenSaveService; it is filled once on first use.
    ''' </summary>
    Private Shared sIOpenSaveService As IOSServicesProvider

    'option list 
    Private Shared sOptionsList As IDictionary

    ''' <summary>
    ''' Types listed here default to the alternative dialog in OpenDialogMode, before any registry
    ''' override is applied.
    ''' </summary>
    Shared smNotSupportTypes() As BExObjectType = _
       {BExObjectType.AnalyzerControl}

    ''' <summary>
    ''' Types listed here are refused by OpenObject(parent, String), which logs a failure and
    ''' returns Nothing without showing a dialog.
    ''' </summary>
    Shared smNotSupport70Types() As BExObjectType = _
       {BExObjectType.AnalyzerQuery}


    ''' <summary>
    ''' Returns the template history as a table. If there is still no connection after one logon
    ''' attempt, or if the service throws, the result is an empty table rather than Nothing, so
    ''' callers can always iterate it.
    ''' </summary>
    Shared Function GetHistoryTemplateList() As dtaBExOHDataTable
        If Not CommunicationFactory.Connected Then
            ' Passes a zero window handle; Connected is checked again afterwards because this call
            ' reports no status here.
            CommunicationFactory.LogOn(IntPtr.Zero, True)
            If Not CommunicationFactory.Connected Then
                Return New dtaBExOHDataTable
            End If
        End If

        Dim lOSHistory As OSHistory
        Try
            lOSHistory = IOpenSaveService.GetHistory(BExObjectType.template)
        Catch ex As Exception
            Log.Trace.Exception(ex, "Open Save Services Failure. Breaking the Action.")
            lOSHistory = Nothing
        End Try
        ' A Nothing history left by the catch block is turned into an empty table by the
        ' converter.
        Return ConvertOpenSaveFormatIntoWadFormat(lOSHistory)
    End Function

    ''' <summary>
    ''' Copies each history entry into a new row, in the order the service enumerates them, widening
    ''' the object type to Int64; iOSHistory is only read and never replaced, despite being passed
    ''' ByRef.
    ''' </summary>
    Private Shared Function ConvertOpenSaveFormatIntoWadFormat(ByRef iOSHistory As OSHistory) As dtaBExOHDataTable
        Dim dtaObjDesc As New dtaBExOHDataTable

        If iOSHistory Is Nothing Then
            Return dtaObjDesc
        End If

        Dim dtaRow As dtaBExOHRow
        Dim lOSHistoryEntry As OSHistoryEntry
        For Each lOSHistoryEntry In iOSHistory
            dtaRow = dtaObjDesc.NewdtaBExOHRow
            With dtaRow
                .TECHNAME = lOSHistoryEntry.ObjectInformation.ObjTechName
                .OBJTYPE = CType(lOSHistoryEntry.ObjectInformation.ObjType(), System.Int64)
                .DESCRIPTION = lOSHistoryEntry.ObjectInformation.objtext
                dtaObjDesc.AdddtaBExOHRow(dtaRow)
            End With
        Next
        Return dtaObjDesc
    End Function

    ''' <summary>
    ''' Lazy singleton: all ShowUseList calls share one dialog instance, so each call overwrites the
    ''' object info and use list set by the previous call.
    ''' </summary>
    Public Shared ReadOnly Property UseListDialog() As UseListDialog
        Get
            If sUseListDialog Is Nothing Then
                sUseListDialog = New UseListDialog()
            End If
            Return sUseListDialog
        End Get
    End Property

    ''' <summary>
    ''' Every service-backed dialog in this class goes through this provider; it is requested once
    ''' for the R3 data provider type and cached, so later calls reuse the same instance.
    ''' </summary>
    Public Shared ReadOnly Property IOpenSaveService() As IOSServicesProvider
        Get
            If sIOpenSaveService Is Nothing Then
                sIOpenSaveService = OSServicesFactory. _
                                     GetOpenSaveServicesProvider(OSDataProvType.R3)
            End If
            Return sIOpenSaveService
        End Get
    End Property


    ''' <summary>
    '''  Calls OpenSave Service to give user the 
    '''  save dialog for a new reusable web item
    ''' </summary>
    Public Shared Function CallSaveDialogforNewWebLibItem(ByVal iForm As System.Windows.Forms.Form) As WADObjectSaveContext
        Dim lSaveContext As WADObjectSaveContext
        Dim lOSSaveAsNewResult As OSSaveAsNewResult

        Dim lCreationText As String
        Dim lCreationTechName As String

        Try
            ' Every occurrence of BITM in the generated name is replaced by the localized label
            ' plus a space, giving a readable default description. For a name such as BITM_1 with
            ' the default label, the text becomes "Web Item _1".
            lCreationTechName = UniqueNameWithDate("BITM")
            lCreationText = lCreationTechName.Replace("BITM", WADText("022", "Web Item") + " ")

            lOSSaveAsNewResult = IOpenSaveService. _
                         SaveObjectAsNew(BExObjectType.weblibitem, _
                                         lCreationTechName, _
                                         lCreationText, _
                                         iForm, WADText("442", "Create new Reusable web item"))

        Catch ex As Exception
            Log.Trace.Exception(ex, "Open Save Services Failure. Breaking the Action.")
            lOSSaveAsNewResult = Nothing
        End Try

        ' Lets pending window messages be processed after the modal service dialog closes, before
        ' the caller continues.
        Application.DoEvents()
        ' Nothing covers both a cancelled dialog and a logged service exception, so the caller
        ' cannot tell the two apart.
        If lOSSaveAsNewResult Is Nothing Then
            Return Nothing
        Else
            With lOSSaveAsNewResult
                ' The context wraps the service result so it can later be handed back to
                ' PostProcessSaveAsNew.
                lSaveContext = New WADObjectSaveContext(lOSSaveAsNewResult)
            End With
        End If
        Return lSaveContext
    End Function

    ''' <summary>
    ''' The folder reference is created for a template with the selection folder view. Service
    ''' failures are only logged, and return False.
    ''' </summary>
    Public Shared Function DoPublishObject(ByVal iObj As BExObjectType, _
                                           ByVal iTEchname As String, _
                                           ByVal iText As String, _
                                           ByVal ipform As System.Windows.Forms.Form, _
                                           ByVal iTitle As String) As Boolean


        Try
            ' The function result stays at its default False if this call throws, so True means
            ' the service returned normally.
            Call IOpenSaveService.CreateObjectRefInFolder(BExObjectType.template, iTEchname, iText, OSFolderView.selection, ipform, iTitle)
            DoPublishObject = True
        Catch ex As Exception
            Log.Trace.Exception(ex, "Open Save Services Failure. Breaking the Action.")
        End Try
        Application.DoEvents()

    End Function

    ''' <summary>
    ''' Only the 7.0 path shows a dialog: aTechName and aText go to the service as the proposed name
    ''' and description. When TrueWAD70 is False, a failure is logged and the function falls
    ''' through, returning Nothing.
    ''' </summary>
    Public Shared Function CallSaveDialogForTemplate(ByRef aTechName As String, _
                                                     ByRef aText As String, _
                                                     ByVal iForm As System.Windows.Forms.Form, _
                                                     Optional ByVal iAsCopy As Boolean = False) As WADObjectSaveContext
        If TrueWAD70 Then
            Dim lSaveContext As WADObjectSaveContext
            Dim lOSSaveAsNewResult As OSSaveAsNewResult

            Try
                lOSSaveAsNewResult = IOpenSaveService.SaveObjectAsNew(BExObjectType.template, _
                                           aTechName, aText, iForm, _
                                           R3Text("ID_WP_TITLE_SAVE_TEMPLATE", "Save Template"))
            Catch ex As Exception
                Log.Trace.Exception(ex, "Open Save Services Failure. Breaking the Action.")
                lOSSaveAsNewResult = Nothing
            End Try

            Application.DoEvents()
            If lOSSaveAsNewResult Is Nothing Then
                Return Nothing
            Else
                lSaveContext = New WADObjectSaveContext(lOSSaveAsNewResult)
                BExTrace.TraceLog("User selected Template '" & lSaveContext.ToString)
            End If

            Return lSaveContext
        Else
            Log.Trace.Fail("call deprecated - 3.x dialog no more available", "")
        End If
    End Function

    Public Shared Function SelectWebLibItemFromOpenDialog(ByRef iTechName As String, _
                                                          ByRef iText As String, ByVal iForm As System.Windows.Forms.Form) As Boolean

        ' DialogStart and Free surround the modal service call; Free comes after the catch, so it
        ' is reached whether the service returns or throws.
        State.DialogStart([Call].CallInAppl)
        Dim lOSOpenResult As OSOpenResult
        Try
            lOSOpenResult = IOpenSaveService.OpenObject(BExObjectType.weblibitem, Nothing, _
                                                            iForm, _
                                                            WADText("081", "Open Reusable web item"))
        Catch ex As Exception
            Log.Trace.Exception(ex, "Open Save Services Failure. Breaking the Action.")
            lOSOpenResult = Nothing
        End Try

        State.Free()
        Application.DoEvents()
        ' The ByRef outputs are written only on success, so on cancel or failure the caller's
        ' values stay unchanged.
        If lOSOpenResult Is Nothing Then
            Return False
        Else
            iTechName = lOSOpenResult.SelectedObjectInfo.ObjTechName
            iText = lOSOpenResult.SelectedObjectInfo.ObjText
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shows the service open dialog for a query or a query view and returns the technical name,
    ''' the text and the AttributeKey (as eInfoCube); the outputs change only when True is returned.
    ''' </summary>
    Public Shared Function SelectQueryOrViewFromOpenDialog( _
        ByVal iOSObjType As BExObjectType, _
        ByRef eTechName As String, _
        ByRef eText As String, _
        ByRef eInfoCube As String, _
        ByVal iForm As System.Windows.Forms.Form _
        ) As Boolean

        Dim lObjName As String = BExObjectConversions.ObjType2ObjTypeString(iOSObjType)

        If TrueWAD70 Then

            Dim lOSOpenResult As OSOpenResult
            Dim lText As String
            ' The type only chooses the dialog title; an unexpected type triggers an assertion but
            ' still opens the dialog, with a placeholder title.
            Select Case iOSObjType
                Case BExObjectType.query
                    lText = WADText("079", "Open BW Query")

                Case BExObjectType.view
                    lText = WADText("080", "Open BW Query View")
                Case Else
                    Log.Trace.Assert(False, "Unknown call for open dialog!" & iOSObjType.ToString)
                    lText = "????"
            End Select

            State.DialogStart([Call].CallInAppl)
            Try
                lOSOpenResult = IOpenSaveService.OpenObject(iOSObjType, Nothing, _
                                                                iForm, _
                                                                lText)
            Catch ex As Exception
                Log.Trace.Exception(ex, "Open Save Services Failure. Breaking the Action.")
                lOSOpenResult = Nothing
            End Try

            State.Free()
            If lOSOpenResult Is Nothing Then
                Return False
            Else
                eTechName = lOSOpenResult.SelectedObjectInfo.ObjTechName
                eText = lOSOpenResult.SelectedObjectInfo.ObjText
                eInfoCube = lOSOpenResult.SelectedObjectInfo.AttributeKey
            End If
        Else
            Log.Trace.Fail("call deprecated - 3.x dialog no more available", "")
            Return False
        End If
        Return True
    End Function

    '21.02.02 - added MSG Cluster
    Shared Function InitRfcConnection(ByVal iLogon As Boolean) As Boolean
        ' Returns True only when a logon was requested and LogOn returned a connection. With
        ' iLogon False no logon is tried, lSapConn stays Nothing and the result is False; a logon
        ' exception is logged, reported to the user and also gives False.
        Dim lSapConn As BExSAPConnection

        If iLogon Then
            Try
                lSapConn = LogOn(True)
            Catch ex As Exception
                Log.Debug.Exception("Logon Failed", ex)
                Message.MsgBox("R3 not available")
                Return False
            End Try
        End If
        If lSapConn Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Opens the query dialog through the string overload of OpenObject with the QU type code; QN
    ''' receives the technical name and IPN the AttributeKey of the selection.
    ''' </summary>
    Shared Function OpenQuery(ByRef QN As String, ByRef IPN As String, ByVal iParentForm As System.Windows.Forms.Form) As Boolean
        'default: qu

        If Not CommunicationFactory.Connected Then
            If Not InitRfcConnection(True) Then
                Return False
            End If
        End If

        Dim lOSOpenResult As OSOpenResult
        lOSOpenResult = OpenObject(iParentForm, "QU")


        If Not lOSOpenResult Is Nothing Then
            QN = lOSOpenResult.SelectedObjectInfo.ObjTechName
            Dim QT = lOSOpenResult.SelectedObjectInfo.objtext
            IPN = lOSOpenResult.SelectedObjectInfo.AttributeKey
            Return True
        Else
            Return False
        End If
    End Function

    Shared Function OpenView(ByRef VN As String, ByRef VText As String, ByVal iParentForm As System.Windows.Forms.Form) As Boolean
        If Not CommunicationFactory.Connected Then
            If Not InitRfcConnection(True) Then
                Return False
            End If
        End If

        Dim ReturnCode As Integer

        ' Unlike OpenQuery, this uses the enum overload, which converts the type to its string
        ' code and back before it reaches the service.
        Dim lOSOpenResult As OSOpenResult = OpenObject(iParentForm, BExObjectType.view)
        If Not lOSOpenResult Is Nothing Then
            VN = lOSOpenResult.SelectedObjectInfo.ObjTechName
            VText = lOSOpenResult.SelectedObjectInfo.ObjText
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Connection handling differs from OpenQuery: the InitRfcConnection result is ignored and
    ''' Connected is checked again, and on failure aMessage receives a text for the caller to show.
    ''' </summary>
    Shared Function OpenTemplate(ByRef aTN As String, ByRef aMessage As String, ByVal iParentForm As System.Windows.Forms.Form) As Boolean

        If Not CommunicationFactory.Connected Then
            InitRfcConnection(True)
            If Not CommunicationFactory.Connected Then
                aMessage = "Connection to BW failed"
                Return False
            End If
        End If

        ' HT is the type code given to the string overload; only the technical name is returned,
        ' and aMessage is left unchanged on both the success and cancel paths.
        Dim lOSOpenResult As OSOpenResult = OpenObject(iParentForm, "HT")
        If Not lOSOpenResult Is Nothing Then
            aTN = lOSOpenResult.SelectedObjectInfo.ObjTechName
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same flow as OpenTemplate, but it opens the report type and also returns the object text.
    ''' </summary>
    Shared Function OpenTemplate35(ByRef aTN As String, ByRef aText As String, ByRef aMessage As String, ByVal iParentForm As System.Windows.Forms.Form) As Boolean
        If Not CommunicationFactory.Connected Then
            InitRfcConnection(True)
            If Not CommunicationFactory.Connected Then
                aMessage = "Connection to BW failed"
                Return False
            End If
        End If

        Dim lOSOpenResult As OSOpenResult = OpenObject(iParentForm, BExObjectType.report)
        If Not lOSOpenResult Is Nothing Then
            aTN = lOSOpenResult.SelectedObjectInfo.ObjTechName
            aText = lOSOpenResult.SelectedObjectInfo.ObjText
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Generic open for any service type: it connects if needed, then returns only the technical
    ''' name; False covers a missing connection, a cancelled dialog and a service failure alike.
    ''' </summary>
    Shared Function OpenSimpleObject(ByVal iType As BExObjectType, ByRef cTechName As String, ByVal iParentForm As System.Windows.Forms.Form) As Boolean
        If Not CommunicationFactory.Connected Then
            If Not InitRfcConnection(True) Then
                Return False
            End If
        End If

        Dim lOSOpenResult As OSOpenResult = OpenObject(iParentForm, iType)
        If Not lOSOpenResult Is Nothing Then
            cTechName = lOSOpenResult.SelectedObjectInfo.ObjTechName
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Chooses how OpenSimpleObject shows its dialog. Types in smNotSupportTypes default to
    ''' Alternative and all others to OpenSaveService; that default goes to RegistryGetEnum as the
    ''' fallback for the WAD value named OPENSAVESERVICECFG_ plus the type's string code. For
    ''' example, a stored value of 3 for a type selects OpenSavePostCorrection.
    ''' </summary>
    Private Shared Function OpenDialogMode(ByVal iType As BExObjectType) As WADOpenDialogMode
        Dim lMode As WADOpenDialogMode
        'some objects don't reside in OpenSaveService
        Dim lFound As Integer = Array.IndexOf(smNotSupportTypes, iType)

        If lFound > -1 Then
            lMode = WADOpenDialogMode.Alternative
        Else
            lMode = WADOpenDialogMode.OpenSaveService
        End If
        lMode = CType(RegistryGetEnum("WAD", _
                                      "OPENSAVESERVICECFG_" & BExObjectConversions.ObjType2ObjTypeString(iType), _
                                      lMode.GetType, lMode), WADOpenDialogMode)
        Return lMode

    End Function

    ''' <summary>
    ''' Dispatches on OpenDialogMode: Alternative skips the backend entirely, OpenSaveService
    ''' returns False on cancel or failure, and OpenSavePostCorrection tries the service first and
    ''' then falls back to the alternative dialog.
    ''' </summary>
    Shared Function OpenSimpleObject(ByVal iType As BExObjectType, ByRef cTechName As String, ByRef cText As String, ByVal iParentForm As System.Windows.Forms.Form) As Boolean
        Select Case OpenDialogMode(iType)
            Case WADOpenDialogMode.Alternative
                Return WADdlgFakeOpen.Run(iType, cTechName, cText, iParentForm)

            Case WADOpenDialogMode.OpenSaveService
                If Not CommunicationFactory.Connected Then
                    If Not InitRfcConnection(True) Then
                        Return False
                    End If
                End If
                Dim ReturnCode As Integer
                Dim lOSOpenResult As OSOpenResult = OpenObject(iParentForm, iType)
                ' A Nothing result leaves this Case and reaches the final Return False.
                If Not lOSOpenResult Is Nothing Then
                    cTechName = lOSOpenResult.SelectedObjectInfo.ObjTechName
                    cText = lOSOpenResult.SelectedObjectInfo.objtext
                    Return True
                End If

            Case WADOpenDialogMode.OpenSavePostCorrection
                'Try to avoid error messages in correction-stage 2006-03
                ' to use OpenDlgs without NetworkError messages
                If Not CommunicationFactory.Connected Then
                    If Not InitRfcConnection(True) Then
                        Return False
                    End If
                End If
                Dim ReturnCode As Integer
                ' Exceptions that escape OpenObject are logged at debug level instead of
                ' surfacing; both that case and a cancelled service dialog end in the alternative
                ' dialog below.
                Try
                    Dim lOSOpenResult As OSOpenResult = OpenObject(iParentForm, iType)
                    If Not lOSOpenResult Is Nothing Then
                        cTechName = lOSOpenResult.SelectedObjectInfo.ObjTechName
                        cText = lOSOpenResult.SelectedObjectInfo.objtext
                        Return True
                    End If
                Catch ex As Exception
                    Log.Debug.Fail("Open Save Call for " & BExObjectConversions.ObjType2ObjTypeString(iType) & " failed", "")
                    Log.Debug.Exception("Open Save Service failed for " & BExObjectConversions.ObjType2ObjTypeString(iType), ex)
                End Try
                ' Reached when the service dialog returns Nothing or throws, so the user still
                ' gets a way to pick the object.
                Return WADdlgFakeOpen.Run(iType, cTechName, cText, iParentForm)

        End Select
        Return False
    End Function

    ''' <summary>
    ''' Converts the enum to its string code and delegates, so both overloads share the
    ''' unsupported-type check and the service call.
    ''' </summary>
    Public Shared Function OpenObject(ByVal parent As Form, ByVal iType As BExObjectType) As OSOpenResult

        Return OpenObject(parent, ObjType2String(iType))

    End Function

    ''' <summary>
    ''' Maps the string code back to a type and refuses the types in smNotSupport70Types. Otherwise
    ''' it shows the service open dialog with no type list and an empty title, and logs service
    ''' exceptions and returns them as Nothing.
    ''' </summary>
    Public Shared Function OpenObject(ByVal parent As Form, ByVal iType As String) As OSOpenResult

        Dim lOSOpenResult As OSOpenResult
        Dim lType As BExObjectType = String2ObjType(iType)
        'some objects don't reside in OpenSaveService
        Dim lFound As Integer = Array.IndexOf(smNotSupport70Types, lType)

        If lFound = -1 Then
            State.DialogStart([Call].CallInAppl)
            Try
                lOSOpenResult = IOpenSaveService.OpenObject(lType, Nothing, parent, "")
            Catch ex As Exception
                Log.Trace.Exception(ex, "Open Save Services Failure. Breaking the Action.")
                lOSOpenResult = Nothing
            End Try

            ' Free runs on both the normal path and the exception path before control returns to
            ' the caller.
            State.Free()
            Application.DoEvents()
            Return lOSOpenResult
        Else
            Log.Trace.Fail("call deprecated - 3.x dialog no more available", "")
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Opens one dialog offering several types, with iDefault as the preselected type; when
    ''' iDefault is omitted it is the enum's zero value. State.Free is called separately in the
    ''' normal path and in the catch, so the dialog state is released on both.
    ''' </summary>
    Public Shared Function OpenObjects(ByVal iParent As Form, _
                                       ByVal iTypes() As BExObjectType, _
                                       Optional ByVal iDefault As BExObjectType = Nothing) As OSOpenResult
        Dim lOSOpenResult As OSOpenResult
        Try
            State.DialogStart([Call].CallInAppl)
            lOSOpenResult = IOpenSaveService.OpenObject(iDefault, iTypes, iParent, "")
            State.Free()
        Catch ex As Exception
            Log.Trace.Exception(ex, "Open Save Services Failure. Breaking the Action.")
            State.Free()
            lOSOpenResult = Nothing
        End Try
        Return lOSOpenResult
    End Function

    Public Shared Function String2ObjType(ByVal iString As String) As BExObjectType
        Return BExObjectConversions.ObjTypeString2ObjectType(iString)

    End Function
    Public Shared Function ObjType2String(ByVal iType As BExObjectType) As String
        Return BExObjectConversions.ObjType2ObjTypeString(iType)
    End Function


    ''' <summary>
    ''' test on success 
    ''' </summary>
    Public Shared Function PostProcessSaveAsNew(ByVal piSaveContext As WADObjectSaveContext) As Boolean
        Dim lOSPostProcSaveAsNewResult As OSPostProcSaveAsNewResult
        Try
            ' The save context is converted back into the service's result type so the service can
            ' update the history and folder entries for the newly saved object.
            lOSPostProcSaveAsNewResult = IOpenSaveService.PostProcessSaveAsNew(piSaveContext.ToOSSaveAsNewResult)
        Catch ex As Exception
            Log.Trace.Exception(ex, "Open Save Services Failure. Breaking the Action.")
            lOSPostProcSaveAsNewResult = Nothing
        End Try
        ' True only when both the history entry and the folder entry were updated; if either flag
        ' is False, the whole step reports failure.
        Return (lOSPostProcSaveAsNewResult.HistoryEntryUpdated And lOSPostProcSaveAsNewResult.FolderEntryUpdated)
    End Function


    ''' <summary>
    ''' Rebuilds sOptionsList with three entries, one each for the workbook, query and alert trees,
    ''' holding an icon, a display text and a GUID column index. The reset comes first, so no
    ''' entries from an earlier build survive.
    ''' </summary>
    Private Shared Sub InitOpenSaveDlg20B()
        optionsListReset()
        '		Echt HTML: ja
        '		Englisch: Arbeitsmappen
        'TEXT: ID_BExOSDLG_TreeID_1
        '       : 1 ID_BExOSDLG_GUIDColIndex_3

        optionsListAdd(cIconWorkbook, "Arbeitsmappen", cTreeWorkbook, cGUIDWorkbook)

        '		Echt HTML: ja
        '		Englisch: Abfragen
        'TEXT: ID_BExOSDLG_TreeID_2
        '       : 2 ID_BExOSDLG_GUIDColIndex_18

        optionsListAdd(cIconQuery, "Queries", cTreeQuery, cGUIDQuery)

        '		Echt HTML: ja
        '		Englisch: Ausnahmen
        'TEXT: ID_BExOSDLG_TreeID_3
        '       : 3 ID_BExOSDLG_GUIDColIndex_18

        optionsListAdd(cIconAlert, "Ausnahmen", cTreeAlert, cGUIDAlert)
    End Sub

    ''' <summary>
    ''' Creates the shared Hashtable on first use and empties it on later calls, so the same
    ''' instance is kept across rebuilds.
    ''' </summary>
    Private Shared Sub optionsListReset()
        If sOptionsList Is Nothing Then
            sOptionsList = New Hashtable
        Else
            sOptionsList.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Builds one OptionList entry and stores it under its tree ID; a second entry with the same
    ''' tree ID replaces the first. SUBTREE_FILTER is an empty string when no filter is passed.
    ''' </summary>
    Private Shared Sub optionsListAdd(ByVal iIconID As Int16, _
                                      ByVal iIconText As String, _
                                      ByVal iTreeID As Int16, _
                                      ByRef iGUIDcolIndex As Int16, Optional ByVal iSubtreeFilter As String = "")
        Dim lOptionListEntry As OptionList
        lOptionListEntry = New OptionList()
        With lOptionListEntry
            .IconId = iIconID
            .Text = iIconText
            .REQUESTED_TREE = iTreeID
            .GUID_COLINDEX = iGUIDcolIndex
            .SUBTREE_FILTER = iSubtreeFilter
        End With
        sOptionsList(iTreeID) = lOptionListEntry
    End Sub

    ''***************************************************************
    ''*
    ''*	Extended file selection functions, that don't use the
    ''*	TaskpaneUI's environment
    ''*
    ''***************************************************************

    Shared Function GetTargetFilename(ByRef iFilename As String, _
        ByVal iTitle As String, _
        ByVal iExtension As String, _
        Optional ByVal idlgCommonDialog As SaveFileDialog = Nothing, _
        Optional ByVal idlgOpenFileDialog As OpenFileDialog = Nothing, _
        Optional ByVal iParentForm As Form = Nothing _
         ) As Boolean

        ' Shows a save dialog (the caller's or a new one) with a title, an initial file name and
        ' an extension-based filter. iFilename is updated only when the dialog result is not
        ' Abort, Cancel, Ignore or No.
        Dim lDialogResult As DialogResult

        If idlgCommonDialog Is Nothing Then _
            idlgCommonDialog = New SaveFileDialog()

        With idlgCommonDialog
            .Title = iTitle
            .FileName = iFilename
            .Filter = GetFileFilterString(iExtension)
            .DefaultExt = iExtension

            ' With no parent form, the dialog is shown without an explicit owner.
            If Not iParentForm Is Nothing Then
                lDialogResult = .ShowDialog(iParentForm)
            Else
                lDialogResult = .ShowDialog()
            End If
        End With

        ' Any other result, such as OK, counts as acceptance.
        If lDialogResult = DialogResult.Abort Or _
           lDialogResult = DialogResult.Cancel Or _
           lDialogResult = DialogResult.Ignore Or _
           lDialogResult = DialogResult.No Or _
           False Then
            Return False
        End If

        iFilename = idlgCommonDialog.FileName
        idlgCommonDialog = Nothing
        Log.Push("User selected file '" & iFilename & "' from Save FileDialog")
        ' An empty name still returns False, even though iFilename has already been overwritten
        ' and logged.
        If Len(iFilename) = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Like GetTargetFilename, but the filter list comes from WADOutputFormat and the filter the
    ''' user picks is mapped back into aOutputFormat.
    ''' </summary>
    Shared Function GetTargetFilenameOutputFormat(ByRef aFilename As String, ByRef aOutputFormat As wad.conv.WADOutputFormat.EnumFormats, _
                                           ByVal iTitle As String, _
                                                  Optional ByVal idlgCommonDialog As SaveFileDialog = Nothing, _
                                                  Optional ByVal idlgOpenFileDialog As OpenFileDialog = Nothing, _
                                                  Optional ByVal iParentForm As Form = Nothing _
                                                  ) As Boolean
        Dim lDialogResult As DialogResult

        If idlgCommonDialog Is Nothing Then _
            idlgCommonDialog = New SaveFileDialog()

        With idlgCommonDialog
            .Title = iTitle
            .FileName = aFilename

            .Filter = WADOutputFormat.FilterStrings

            ' FileDialog.FilterIndex is 1-based while WADOutputFormat works with 0-based
            ' positions, hence the +1 here and the -1 when reading back. A format at position 0
            ' preselects the first filter; if the user picks the third filter, FilterIndex is 3
            ' and position 2 is mapped back.
            .FilterIndex = 1 + WADOutputFormat.FilterIndex(aOutputFormat)
            .DefaultExt = WADOutputFormat.FileExtension(aOutputFormat)

            If Not iParentForm Is Nothing Then
                lDialogResult = .ShowDialog(iParentForm)
            Else
                lDialogResult = .ShowDialog()
            End If
        End With

        If lDialogResult = DialogResult.Abort Or _
           lDialogResult = DialogResult.Cancel Or _
           lDialogResult = DialogResult.Ignore Or _
           lDialogResult = DialogResult.No Or _
           False Then
            Return False
        End If

        aFilename = idlgCommonDialog.FileName
        ' The format follows the filter left selected in the dialog, not the extension typed in
        ' the file name.
        aOutputFormat = WADOutputFormat.FilterIndex2OutputFormat(idlgCommonDialog.FilterIndex - 1)
        idlgCommonDialog = Nothing
        Log.Push("User selected file '" & aFilename & "' and OutputFormat:  " & aOutputFormat.ToString & "' from Save FileDialog")

        If Len(aFilename) = 0 Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Open-file counterpart of GetTargetFilenameOutputFormat: the file must exist
    ''' (CheckFileExists), and the selected filter sets aInputFormat using the same shift between
    ''' 0-based and 1-based indexes.
    ''' </summary>
    Shared Function GetSourceFilenameInputFormat(ByRef aFilename As String, ByRef aInputFormat As wad.conv.WADOutputFormat.EnumFormats, _
                                                  ByVal iTitle As String, _
                                                  Optional ByVal idlgOpenFileDialog As OpenFileDialog = Nothing, _
                                                  Optional ByVal iParentForm As Form = Nothing _
                                                  ) As Boolean
        Dim lDialogResult As DialogResult

        If idlgOpenFileDialog Is Nothing Then _
            idlgOpenFileDialog = New OpenFileDialog

        With idlgOpenFileDialog
            .Title = iTitle
            .CheckFileExists = True
            .FileName = aFilename

            .Filter = WADOutputFormat.FilterStrings

            .FilterIndex = 1 + WADOutputFormat.FilterIndex(aInputFormat)
            .DefaultExt = WADOutputFormat.FileExtension(aInputFormat)

            If iParentForm IsNot Nothing Then
                lDialogResult = .ShowDialog(iParentForm)
            Else
                ' Without a parent, the application's active form becomes the owner; if no form is
                ' active, the owner is Nothing.
                lDialogResult = .ShowDialog(Form.ActiveForm)
            End If
        End With

        If lDialogResult = DialogResult.Abort Or _
           lDialogResult = DialogResult.Cancel Or _
           lDialogResult = DialogResult.Ignore Or _
           lDialogResult = DialogResult.No Or _
           False Then
            Return False
        End If

        aFilename = idlgOpenFileDialog.FileName
        aInputFormat = WADOutputFormat.FilterIndex2OutputFormat(idlgOpenFileDialog.FilterIndex - 1)
        idlgOpenFileDialog = Nothing
        Log.Push("User selected file '" & aFilename & "' and OutputFormat:  " & aInputFormat.ToString & "' from Open FileDialog")

        If aFilename = String.Empty Then Return False
        Return True
    End Function

    Shared Function GetSourceFilename(ByRef iFilename As String, _
                                      ByVal iTitle As String, _
                                      ByVal iExtension As String, _
                                      Optional ByVal idlgOpenFileDialog As OpenFileDialog = Nothing, _
                                      Optional ByVal iParent As Form = Nothing _
                                      ) As Boolean
        ' Open-file dialog with an extension-based filter. Unlike the other file functions, only
        ' Cancel and None count as an abort, so any other result reads the file name back.
        Dim lDialogResult As DialogResult

        If idlgOpenFileDialog Is Nothing Then _
            idlgOpenFileDialog = New OpenFileDialog

        With idlgOpenFileDialog
            .Title = iTitle
            .CheckFileExists = True
            .FileName = iFilename
            .Filter = GetFileFilterString(iExtension)
            If iParent IsNot Nothing Then
                lDialogResult = .ShowDialog(iParent)
            Else
                lDialogResult = .ShowDialog(Form.ActiveForm)
            End If
        End With

        If lDialogResult = DialogResult.Cancel Or lDialogResult = DialogResult.None Then
            Return False
        End If

        iFilename = idlgOpenFileDialog.FileName

        BExTrace.TraceLog("User selected file '" & iFilename & "' from Open FileDialog")
        ' An empty name returns False after iFilename has already been overwritten and traced.
        If Len(iFilename) = 0 Then
            Return False
        End If
        idlgOpenFileDialog = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Builds a filter in FileDialog's "label (pattern)|pattern" form for a few known extensions.
    ''' The comparison is case-sensitive, so "htm" or "html" gives "HTML files (*.htm,
    ''' *.html)|*.htm; *.html", while "HTML" or any unlisted extension falls to the all-files filter
    ''' "(*.*)|*.*".
    ''' </summary>
    Private Shared Function GetFileFilterString(ByVal iExtension As String) As String
        Dim lHeader As String, lFilter As String
        If iExtension = "ivu" Then
            lHeader = R3Text("ID_WP_IVIEW_FILES", "iView files")
            lFilter = lHeader & " (*.ivu)|*.ivu"
        ElseIf iExtension = "exe" Then
            lHeader = R3Text("ID_WP_EXE_FILES", "Executable files")
            lFilter = lHeader & " (*.exe)|*.exe"
        ElseIf iExtension = "html" Or iExtension = "htm" Then
            lHeader = R3Text("ID_WP_HTML_FILES", "HTML files")
            lFilter = lHeader & " (*.htm, *.html)|*.htm; *.html"
        Else
            lHeader = R3Text("ID_WP_ALL_FILES", "All files")
            lFilter = lHeader & " (*.*)|*.*"
        End If
        Return lFilter
    End Function


#Region "UseList Dialog"
    ''' <summary>
    ''' Fills the shared dialog with the object's type, text and name (in that order for
    ''' SetObjectInfo) and with the use list, then runs it; because the dialog is shared, each call
    ''' replaces what the previous call set.
    ''' </summary>
    Public Shared Sub ShowUseList(ByVal iObjType As String, ByVal iObjName As String, _
        ByVal iObjText As String, ByVal iUseList As Object)
        With UseListDialog
            .SetObjectInfo(iObjType, iObjText, iObjName)
            .UseList = iUseList
            .Run()
        End With
    End Sub
#End Region

End Class
