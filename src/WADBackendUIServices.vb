' Gathers the dialog-driven steps around web templates and related objects: uploading an HTML file
' as a template, asking whether to save or delete, saving under the current or a new name,
' launching help or documentation in the backend, and opening a chosen query or query view in the
' browser. File pickers, save dialogs and message boxes come from WADOSDialogues and MsgBox, while
' storage is handed to WADBackendTemplateServices, so each routine collects the user's choices
' first and only then calls the backend. The save path runs PromptSaveTemplateIfNecessary or
' PromptSaveTemplateAlways into PromptSaveTemplateInternal, which on Yes calls DoSaveTemplateInt,
' and new templates get a generated name from UniqueNameWithDate. Shared state is limited to the
' drag-and-drop object and the last timestamp issued for generated names, both kept across all
' callers.
Option Strict Off
Option Explicit On

Imports com.sap.bi.et.wad.wadconst.GlobalConst
Imports System.IO
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExObjects
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

''' <summary>
''' Most members are Shared; the help, documentation, F4 lookup, byte conversion and interface-typed
''' error handler are instance members and need an object of this class.
''' </summary>
Public Class WADBackendUIServices

    Private Const gcVirtualIIDPrefix As String = "!IID_"
    Private Const gcMaxCounter As Integer = 1

    Private Shared psInitialized As Boolean
    Private Shared gIIDCounter As String

    Protected Shared oDnDObject As Object

    ''' <summary>
    ''' Last timestamp handed out by UniqueNameWithDate; it starts at Date.MinValue, so the first
    ''' call simply uses the current UTC time.
    ''' </summary>
    Private Shared gNewTimestamp As Date

#Region "Templates"

    REM -- Upload

    Public Shared Sub DoUploadTemplate(ByVal iForm As System.Windows.Forms.Form)

        Dim lFullFileName As String
        ' Left empty so the save dialog opened by the upload starts without a proposed technical
        ' name.
        Dim lSaveAsTechnameHolder As String = ""
        Dim lParam As String

        lParam = WADR3Text.R3Text("ID_WP_MNU_TMPL_UPLOAD", "Upload file to server...")

        ' A cancelled file dialog ends the upload before any save dialog is shown.
        If Not WADOSDialogues.GetSourceFilename(lFullFileName, lParam, "html", Nothing, iForm) Then
            Exit Sub
        End If

        DoUI_UploadTemplateFromFile_OS(lFullFileName, lSaveAsTechnameHolder, iForm)

    End Sub

    ''' <summary>
    ''' Asks for the target name and location, then uploads the file; returns False if the save
    ''' dialog is cancelled, otherwise whatever the backend upload returns.
    ''' </summary>
    Public Shared Function DoUI_UploadTemplateFromFile_OS(ByVal iFullFileName As String, _
                                                          ByRef aTemplateTechname As String, _
                                                          ByVal iForm As System.Windows.Forms.Form) As Boolean

        Dim lNewTechNameHolderForSaveDialog As String = aTemplateTechname
        Dim lOSContext As WADObjectSaveContext
        Dim lOpenTitle As String

        lOpenTitle = "Select Template For Upload"
        lOSContext = WADOSDialogues.CallSaveDialogForTemplate(lNewTechNameHolderForSaveDialog, _
                                                              lOpenTitle, iForm, False)
        If lOSContext Is Nothing Then Return False
        ' The caller's name is only overwritten once the dialog was confirmed, so a cancel leaves
        ' aTemplateTechname unchanged.
        aTemplateTechname = lNewTechNameHolderForSaveDialog
        Return WADBackendTemplateServices.UploadTemplate(iFullFileName, lOSContext)

    End Function

    REM -- save

    REM  Added optional iForm parameter. WP: In all usages it is not necessary, but it has impact only if 
    REM  call to the R3Text changes - i.e. data is shown in different language from a R3 text, or we show help text.
    REM  backend services should get text through the WADStatic lib.
    Public Overloads Shared Function PromptSaveTemplateIfNecessary( _
            ByVal iTemplate As IWebTemplate, Optional ByVal iForm As System.Windows.Forms.Form = Nothing, _
            Optional ByVal iForceQuestion As Boolean = False) As GlobalConst.PromptSaveTemplateResult

        PromptSaveTemplateIfNecessary = _
            PromptSaveTemplateInternal(iTemplate, iForceQuestion, iForm)

    End Function

    Public Overloads Shared Function PromptSaveTemplateAlways( _
            ByVal iTemplate As IWebTemplate, Optional ByVal iForm As System.Windows.Forms.Form = Nothing) _
            As GlobalConst.PromptSaveTemplateResult

        PromptSaveTemplateAlways = PromptSaveTemplateInternal(iTemplate, True, iForm)

    End Function

    ''' <summary>
    ''' Returns PromptResultNotNecessary without asking when the stored XML is unchanged and no
    ''' prompt is forced; otherwise the Yes/No/Cancel answer decides the result, and only Yes
    ''' triggers a save.
    ''' </summary>
    Private Shared Function PromptSaveTemplateInternal( _
            ByVal iTemplate As IWebTemplate, _
            Optional ByVal iForcedPrompt As Boolean = False, Optional ByVal iForm As System.Windows.Forms.Form = Nothing) _
            As GlobalConst.PromptSaveTemplateResult

        Dim lQuestion As String

        If iTemplate.isStoredXmlHasChanged Or iForcedPrompt Then

            lQuestion = WADR3Text.R3Text( _
                    "ID_WP_SAVE_CHANGES_TO_TEMPLATE", _
                    "Do you want to save changes to Web Template '&1'?", iTemplate.TechText)

            Select Case MsgBox(lQuestion, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.DefaultButton1, GlobalConst.AppTitle)

                REM User says 'no', no further checks, just go on - handle this as a 'success'
                REM and treat the template as correctly closed.
                Case MsgBoxResult.No
                    Return GlobalConst.PromptSaveTemplateResult.PromptResultDontSave

                REM User wants to cancel - leave the template in the editor, but don't close.
                Case MsgBoxResult.Cancel
                    Return GlobalConst.PromptSaveTemplateResult.PromptResultCancel

                REM User wants to save - let's save.
                Case MsgBoxResult.Yes
                    ' Saves under the existing name (not Save As); a new template still gets a
                    ' name dialog inside DoSaveTemplateInt. With Option Strict Off the
                    ' IWebTemplate argument is converted to WebTemplate at run time.
                    If DoSaveTemplateInt(iTemplate, False, iForm) Then
                        Return GlobalConst.PromptSaveTemplateResult.PromptResultSaveSuccess
                    Else
                        Return GlobalConst.PromptSaveTemplateResult.PromptResultSaveError
                    End If

            End Select

        Else
            Return GlobalConst.PromptSaveTemplateResult.PromptResultNotNecessary
        End If

    End Function

    ''' <summary>
    ''' Returns True for a Nothing template and False when the XML state cannot be accepted, is not
    ''' valid XML, or a name dialog is cancelled (the function result is never assigned on those
    ''' exits). Otherwise it returns the backend save result and, on success, marks the template as
    ''' stored.
    ''' </summary>
    Public Shared Function DoSaveTemplateInt( _
                ByVal iTemplate As pageobjects.WebTemplate, _
                ByVal iSaveAs As Boolean, ByVal iForm As System.Windows.Forms.Form _
            ) As Boolean
        Dim lTechName As String
        Dim lTemplate As pageobjects.WebTemplate
        Dim lIsNew As Boolean
        Dim lTxt As String

        lTemplate = iTemplate

        If lTemplate Is Nothing Then Return True

        REM -- Den akzeptierten Zustand einholen
        If Not lTemplate.ObtainValidAcceptedXMLState Then
            Return False
        End If

        ' Not binds tighter than Or, so this reads (Not XMLValid) Or XMLAbout: either condition
        ' aborts the save.
        If Not lTemplate.TemplateState.XMLValid Or lTemplate.TemplateState.XMLAbout Then
            Log.Push("Abandoning DoSaveTemplateInt due to non-xml-format!")
            Return False
        End If

        REM  Get TechName and Description
        With lTemplate
            lTechName = .TechName
            lTxt = .TxtLG
        End With

        Dim lObjectSaveContext As WADObjectSaveContext
        Dim lResult As Boolean

        REM set default for boolean isNew of the template - if .IsNew is set then it is already a new template.
        lIsNew = False

        If lTemplate.IsNew Then
            Dim lNewTechName As String
            Dim lTitle As String

            ' New templates get a generated name such as "BTMP_<yyyyMMdd_HHmmss>", and the title
            ' swaps "BTMP" for the localized "Web Template " text so the dialog shows a readable
            ' default.
            lNewTechName = UniqueNameWithDate("BTMP")
            lTitle = lNewTechName.Replace("BTMP", WADR3Text.WADText("021", "Web Template") & " ")
            lObjectSaveContext = WADOSDialogues.CallSaveDialogForTemplate(lNewTechName, lTitle, iForm, True)
            If lObjectSaveContext Is Nothing Then Exit Function
            lIsNew = True

        ElseIf iSaveAs Then

            ' Save As proposes the current technical name and description, which the user may
            ' change in the dialog.
            lObjectSaveContext = WADOSDialogues.CallSaveDialogForTemplate(lTemplate.TechName, lTemplate.TxtLG, iForm, True)
            If lObjectSaveContext Is Nothing Then Exit Function
            lIsNew = True

        Else
            ' A plain save builds its context straight from the template, so no dialog is shown.
            lObjectSaveContext = New WADObjectSaveContext(lTemplate)
        End If

        If lObjectSaveContext Is Nothing Then
            Exit Function
        End If

        ' Both new templates and Save As go through SaveTemplateAs; only an existing template
        ' saved in place uses SaveTemplate.
        If lTemplate.IsNew = True Or iSaveAs Then
            lResult = WADBackendTemplateServices.SaveTemplateAs(lTemplate, _
                lObjectSaveContext)
        Else
            lResult = WADBackendTemplateServices.SaveTemplate(lTemplate, _
                lObjectSaveContext, " ", True)
        End If

        ' Post-processing runs only when a dialog produced a new object and the backend save
        ' succeeded.
        If lResult And lIsNew Then
            WADOSDialogues.PostProcessSaveAsNew(lObjectSaveContext)
        End If

        If lResult Then
            ' Records the saved XML as the stored version and clears the modified flag, so a later
            ' prompt sees the template as unchanged.
            lTemplate.LastStoredXml = lTemplate.CurrentBestXML
            lTemplate.IsModified = False
        End If

        DoSaveTemplateInt = lResult

    End Function

    ''' <summary>
    ''' Builds "&lt;prefix&gt;_&lt;UTC yyyyMMdd_HHmmss&gt;" no longer than 40 characters: the stamp
    ''' is 15 characters, so the prefix is cut to 40 - 15 - 1 = 24 characters.
    ''' </summary>
    Public Shared Function UniqueNameWithDate(ByVal iPrefix As String) As String

        Dim ltargetNameLen As Integer
        Dim lTimeStamp As String
        Dim lCurrTime As Date

        lCurrTime = Date.UtcNow
        REM DATEDIFF
        If (lCurrTime < gNewTimestamp) Then lCurrTime = gNewTimestamp
        REM DATEADD
        If (lCurrTime < gNewTimestamp.AddSeconds(1)) Then lCurrTime = lCurrTime.AddSeconds(1)

        gNewTimestamp = lCurrTime

        lTimeStamp = lCurrTime.ToString("yyyyMMdd_HHmmss")
        ltargetNameLen = 40 - Len(lTimeStamp) - 1

        UniqueNameWithDate = Left$(iPrefix, ltargetNameLen) & "_" & lTimeStamp

    End Function

    ''' <summary>
    ''' Tells the user the template will be closed unchanged and writes the template name to the
    ''' log; closing itself is left to the caller.
    ''' </summary>
    Public Shared Sub HandleGetDocHTMLError(ByVal iTemplate As pageobjects.WebTemplate)

        Dim lText As String

        lText = WADR3Text.R3Text("ID_WP_DHTML_ERR", _
                "An internal error occurred when parsing the template's HTML code.") _
                & vbNewLine & WADR3Text.R3Text("ID_WP_CLOSE_TMPL_WO_SAVE", _
                "The template will be closed without changes.")
        MsgBox(lText, MsgBoxStyle.OkOnly, GlobalConst.AppTitle)
        Log.Push("Template '" & iTemplate.TechName & _
                "'closed because HTML could not be read from DHTML control.")

    End Sub

#End Region

#Region "Drag & Drop"
    ''' <summary>
    ''' Shared holder for the object being dragged, so the drag source and drop target can exchange
    ''' it without a direct reference.
    ''' </summary>
    Public Shared Property DnDObject() As Object
        Get
            DnDObject = oDnDObject
        End Get
        Set(ByVal Value As Object)
            oDnDObject = Value
        End Set
    End Property
#End Region

#Region "Event-Handler properties"

    Public ReadOnly Property EventsLocked() As Boolean
        Get
            EventsLocked = False
        End Get
    End Property

#End Region

#Region "semantic delete"

    ''' <summary>
    ''' A Nothing template counts as confirmed and returns True without asking; otherwise only a Yes
    ''' answer returns True.
    ''' </summary>
    Public Shared Function PromptTemplateDelete( _
                ByVal iTemplate As IWebTemplate) As Boolean

        Dim lQuestion As String
        Dim lResult As MsgBoxResult

        If iTemplate Is Nothing Then Return True

        lQuestion = WADR3Text.R3Text( _
                "ID_WP_DEL_TEMPLATE", _
                "Do you really want to delete template '&1'?", iTemplate.TechText)
        lResult = MsgBox(lQuestion, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton1, GlobalConst.AppTitle)

        PromptTemplateDelete = (lResult = MsgBoxResult.Yes)

    End Function

    ''' <summary>
    ''' Same rule as PromptTemplateDelete: a Nothing element returns True, and the name shown comes
    ''' from WebLibItem.TechName.
    ''' </summary>
    Public Shared Function PromptItemDelete( _
            ByVal iItem As System.Xml.XmlElement) As Boolean
        Dim lQuestion As String
        Dim lResult As MsgBoxResult

        If iItem Is Nothing Then Return True

        lQuestion = WADR3Text.R3Text( _
                "ID_WP_DEL_ITEM", _
                "Do you really want to delete IWeb item '&1'?", WebLibItem.TechName(iItem))
        lResult = MsgBox(lQuestion, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton1, GlobalConst.AppTitle)

        PromptItemDelete = (lResult = MsgBoxResult.Yes)

    End Function

#End Region

    ''' <summary>
    ''' Opens the dialog for a new web library item and returns its save context, or Nothing when
    ''' the dialog is cancelled; iWithMessage is not read.
    ''' </summary>
    Public Shared Function CreateNewWebLibItemXXXyz(ByVal iWithMessage As Boolean, _
                    Optional ByVal iForm As System.Windows.Forms.Form = Nothing) As WADObjectSaveContext

        Dim lOSContext As WADObjectSaveContext

        lOSContext = WADOSDialogues.CallSaveDialogforNewWebLibItem(iForm)
        If lOSContext Is Nothing Then Return Nothing
        Return lOSContext

    End Function

    ''' <summary>
    ''' Parses s as hexadecimal through the "&amp;H" prefix, so "1F" gives 31; an empty string gives
    ''' 0.
    ''' </summary>
    Private Function Str2Byte(ByRef s As String) As Byte

        If Len(s) = 0 Then
            Str2Byte = 0
        Else
            Str2Byte = CByte("&H" & s)
        End If

    End Function

#Region "Documentation / Help"

    ''' <summary>
    ''' Launches backend help for iHelpId by sending a single import row with object type "!HLP"
    ''' through rszxBDNLaunch.
    ''' </summary>
    Public Sub DisplayHelp(Optional ByVal iHelpId As String = "1A456A3BADC1B315E10000000A114084")
        REM primary function name: rszxBDNLaunch, group-name=RSZX, first secondary=BDNLAUNCH
        Dim ltExportTable As Communication.RZX0.RSZX_EPAR_BDN_LAUNCHTable
        Dim ltImportTable As New Communication.RZX0.RSZX_IPAR_BDN_LAUNCHTable
        Dim r_symtype As Integer

        With CType(ltImportTable.AddNew, Communication.RZX0.RSZX_IPAR_BDN_LAUNCH)
            .TLOGO = "!HLP"
            .OBJECT_NAME = iHelpId
        End With

        Communication.CommunicationFactory.RZX0.rszxBDNLaunch( _
            ltImportTable, _
            ltExportTable, _
            r_symtype)

    End Sub

    ''' <summary>
    ''' Same launch as DisplayHelp but with caller-chosen object type and name; READ_ONLY is sent as
    ''' "X" for true and a blank for false.
    ''' </summary>
    Public Sub DisplayDocumentation(ByVal iTlogoId As String, _
            ByVal iObjectId As String, Optional ByVal iReadOnly As Boolean = False)
        REM primary function name: rszxBDNLaunch, group-name=RSZX, first secondary=BDNLAUNCH
        Dim ltExportTable As Communication.RZX0.RSZX_EPAR_BDN_LAUNCHTable
        Dim ltImportTable As New Communication.RZX0.RSZX_IPAR_BDN_LAUNCHTable
        Dim r_symtype As Integer

        With CType(ltImportTable.AddNew, Communication.RZX0.RSZX_IPAR_BDN_LAUNCH)
            .TLOGO = iTlogoId
            .OBJECT_NAME = iObjectId
            .READ_ONLY = IIf(iReadOnly, "X", " ")
        End With

        Communication.CommunicationFactory.RZX0.rszxBDNLaunch( _
            ltImportTable, _
            ltExportTable, _
            r_symtype)

    End Sub

    ''' <summary>
    ''' Instance counterpart of the shared HandleGetDocHTMLError for callers holding the
    ''' IWebTemplate interface; it shows the same message and writes the same log line.
    ''' </summary>
    Public Sub HandleGetDocHTMLError(ByVal iTemplate As WADConst.IWebTemplate)

        Dim lText As String

        lText = WADR3Text.R3Text("ID_WP_DHTML_ERR", _
            "An internal error occurred when parsing the template's HTML code.") _
            & vbNewLine & WADR3Text.R3Text("ID_WP_CLOSE_TMPL_WO_SAVE", _
            "The template will be closed without changes.")
        MsgBox(lText, MsgBoxStyle.OkOnly, GlobalConst.AppTitle)
        Log.Push("Template '" & iTemplate.TechName & _
                "'closed because HTML could not be read from DHTML control.")

    End Sub

#End Region

#Region "I-Items"
    ''' <summary>
    ''' Reads red from the low byte, green from the next and blue from the third. Example: 33023
    ''' gives 255, 128 and 0, producing "RGB(255,128,0)".
    ''' </summary>
    Public Shared Function RGBColor2Text(ByVal iRGBColor As Integer) As String
        Dim lRed As Byte
        Dim lGreen As Byte
        Dim lBlue As Byte

        lRed = iRGBColor Mod 256
        lGreen = (iRGBColor \ (256)) Mod 256
        lBlue = (iRGBColor \ (65536)) Mod 256

        RGBColor2Text = "RGB(" & lRed & "," & lGreen & "," & lBlue & ")"

    End Function
    ''' <summary>
    ''' Parsing always starts at character 5, so the text must begin with "RGB(". For
    ''' "RGB(255,128,0)" the commas at 8 and 12 and the ")" at 14 cut out "255", "128" and "0",
    ''' giving 33023, the reverse of RGBColor2Text.
    ''' </summary>
    Public Shared Function RetrieveRGBValue(ByRef iRGBString As String) As Integer
        Dim lLen As Short
        Dim lProcessed As Short
        Dim lRGBLevel As String

        REM find "RGB(" in string
        If InStr(iRGBString, "RGB(") > 0 Then
            REM length of RGB-Function
            lProcessed = Len("RGB(") + 1
            REM find first value
            lLen = InStr(lProcessed, iRGBString, ",")
            ' InStr returns 0 when nothing is found, and 0 tests as False here, so a missing
            ' separator drops to the syntax message.
            If lLen Then
                REM extract first value
                Dim lRed As String
                lRed = Mid(iRGBString, lProcessed, lLen - lProcessed)
                REM find second value
                lProcessed = lLen + 1
                lLen = InStr(lProcessed, iRGBString, ",")
                If lLen Then
                    REM extract second value
                    Dim lGreen As String
                    lGreen = Mid(iRGBString, lProcessed, lLen - lProcessed)

                    lProcessed = lLen + 1
                    REM find third value
                    lLen = InStr(lProcessed, iRGBString, ")")
                    If lLen Then
                        REM extract third value
                        Dim lBlue As String
                        lBlue = Mid(iRGBString, lProcessed, lLen - lProcessed)
                        RetrieveRGBValue = RGB(CShort(lRed), CShort(lGreen), CShort(lBlue))
                        Exit Function
                    End If

                End If

            End If

        End If

        ' Reached only when parsing fails; the function then returns its default value 0.
        MsgBox("Syntax: RGB(RedValue, GreenValue, BlueValue)" & vbNewLine & "Value range: 0 - 255")
    End Function
#End Region

#Region "tmp"

    ''' <summary>
    ''' Fills whichever of eText or eValue is missing from the F4 list: an empty eText is looked up
    ''' by TechName, otherwise eValue is looked up by Description. The first matching entry wins, so
    ''' duplicate descriptions resolve to the earliest one.
    ''' </summary>
    Public Sub GetF4TechNameOrDesc(ByVal iF4List As Collection, ByRef eText As String, ByRef eValue As String, ByRef iDropDown As Boolean)

        Dim lList As F4Help

        REM Falls description mehrdeutig is, nur technname returnen!!
        If eText = "" Then
            For Each lList In iF4List
                If lList.TechName = eValue Then
                    eText = lList.Description
                    Exit For
                End If
            Next
            ' Outside a drop-down the raw value stands in when no description is found, so the
            ' text is never left empty.
            If Not iDropDown Then
                If eText = "" Then eText = eValue
            End If
        Else
            Log.Push(VB6.TabLayout("Internal Warning: Des is feil net eindeutig!!  GetF4NameOrDesc"))
            For Each lList In iF4List
                If lList.Description = eText Then
                    eValue = lList.TechName
                    Exit For
                End If
            Next
            ' Likewise, outside a drop-down the typed text becomes the value when no entry
            ' matches.
            If Not iDropDown Then
                If eValue = "" Then
                    eValue = eText
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Lets the user pick a query or a query view and opens it in the browser; "QU" selects the
    ''' query branch and anything else the query view branch.
    ''' </summary>
    Public Shared Function CallOpenDialogAndLaunchViewSaveWebDialogFor(ByVal iObjType As String, _
            ByVal iForm As System.Windows.Forms.Form) As Boolean
        Dim lRFCError As Integer
        Dim lRFCMessage As String
        Dim lRes As Communication.RSWAD.BICS_PROV_T_MESSAGE
        Dim lObjType As String
        Dim lObjectName As String
        Dim lDescription As String
        Dim lParent As String

        lRFCError = 0
        lRFCMessage = ""
        lRes = New Communication.RSWAD.BICS_PROV_T_MESSAGE
        ' The dialog expects the object type as text, so the converted type is turned back into a
        ' string.
        lObjType = CStr(WADOSDialogues.String2ObjType(iObjType))
        If Not WADOSDialogues.SelectQueryOrViewFromOpenDialog(lObjType, _
                lObjectName, lDescription, lParent, iForm) Then
            Exit Function
        End If

        ' Queries need both a name and an InfoProvider from the dialog; query views only need a
        ' name.
        If iObjType = "QU" Then

            REM -- Call URL
            If Len(lObjectName) = 0 Or Len(lParent) = 0 Then
                MsgBox("Internal error: Name of Query and/or InfoProvider is empty.")
            Else

                Try

                    Communication.BExURLServices.LaunchObjectInBrowser(BExObjectType.RRI, lObjectName, "", 0, "", Nothing)

                Catch lExc As Exception
                    ' A thrown exception is passed on with the error variable so that the check
                    ' below can show the result message.
                    WADRFCMessageDisplay.ProcessRFCException(lExc, lRFCError, "RSWAD_URL_GET")
                End Try

                ' lRes is a fresh, empty message object, so only the error code and function name
                ' carry information to the display.
                If lRFCError <> 0 Then
                    WADRFCMessageDisplay.processRFCResult(lRes, lRFCError, lRFCMessage, "RSWAD_URL_GET")
                End If


            End If

        Else

            REM -- Call URL
            If Len(lObjectName) = 0 Then
                MsgBox("Internal error: Name of Query view is empty.")
            Else

                Try

                    Communication.BExURLServices.LaunchObjectInBrowser(BExObjectType.RQV, lObjectName, "", 0, "", Nothing)

                Catch lExc As Exception
                    WADRFCMessageDisplay.ProcessRFCException(lExc, lRFCError, "RSWAD_URL_GET")
                End Try

                If lRFCError <> 0 Then
                    WADRFCMessageDisplay.processRFCResult(lRes, lRFCError, lRFCMessage, "RSWAD_URL_GET")
                End If


            End If

        End If

    End Function

#End Region

End Class
