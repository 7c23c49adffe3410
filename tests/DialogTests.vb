Imports System.Linq
Imports System.Windows.Forms
Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.conv
Imports com.sap.bi.et.wad.WADBackend

''' <summary>The open, save and file dialogs; every dialog is answered by the test.</summary>
Public Class DialogTests
    Implements IDisposable

    ''' <summary>
    ''' Holds, for each value name, what HKCU\Software\WAD held before this test first changed it; a
    ''' stored Nothing means the value did not exist and must be deleted again.
    ''' </summary>
    Private ReadOnly mSavedRegistry As New Dictionary(Of String, Object)

    ''' <summary>Sets a value under HKCU\Software\WAD; Dispose puts the old one back (or deletes it).</summary>
    Private Sub SetRegistry(ByVal iName As String, ByVal iValue As String)
        ' CreateSubKey opens the key, or creates it when it is missing, so SetRegistry works on a
        ' machine that has never had the key.
        Using lKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\WAD")
            ' Only the first change of a name records the old value, so a second SetRegistry for
            ' the same name still restores the value from before the test.
            If Not mSavedRegistry.ContainsKey(iName) Then mSavedRegistry(iName) = lKey.GetValue(iName)
            lKey.SetValue(iName, iValue)
        End Using
    End Sub

    ''' <summary>
    ''' xUnit creates a new instance for each test and disposes it afterwards, so registry changes
    ''' made by one test never reach the next.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Using lKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\WAD")
            For Each lSaved In mSavedRegistry
                ' The False argument makes DeleteValue skip a value that is already gone instead
                ' of throwing, so restoring is harmless even when the value has been removed in
                ' the meantime.
                If lSaved.Value Is Nothing Then lKey.DeleteValue(lSaved.Key, False) Else lKey.SetValue(lSaved.Key, lSaved.Value)
            Next
        End Using
    End Sub

    ''' <summary>Clicks a button posted, so that a message box the click opens is answered by the next tick; a refused click ends the dialog.</summary>
    Private Shared Sub Press(ByVal iForm As Form, ByVal iCaption As String)
        ' BeginInvoke posts the click to the form's message queue and returns at once, so the
        ' click runs inside the dialog's own modal loop rather than in the handler that answered
        ' it.
        iForm.BeginInvoke(New Action(Sub()
                                         DialogAnswerer.FindButton(iForm, iCaption).PerformClick()
                                         ' A form that is still visible without a DialogResult
                                         ' after the click has refused it, for example because the
                                         ' input did not pass the dialog's checks. Setting Cancel
                                         ' ends the modal loop, so the test does not hang.
                                         If iForm.Visible AndAlso iForm.DialogResult = DialogResult.None Then iForm.DialogResult = DialogResult.Cancel
                                     End Sub))
    End Sub

    ''' <summary>Types a technical name into the open/save dialog (or the small one) and clicks OK; any other window is closed.</summary>
    Private Shared Function Pick(ByVal iName As String, Optional ByVal iText As String = Nothing, Optional ByVal iFolder As String = Nothing) As Action(Of Form)
        Return Sub(ByVal iForm As Form)
                   ' A window without txtTechName is not one of the open or save dialogs this
                   ' answer is for, so it is closed unfilled.
                   If DialogAnswerer.Find(iForm, "txtTechName") Is Nothing Then
                       iForm.Close()
                       Return
                   End If
                   DialogAnswerer.Find(iForm, "txtTechName").Text = iName
                   ' txtText and txtFolder are filled only when the caller passes a value, so the
                   ' text and role the dialog proposes otherwise stay as they are.
                   If iText IsNot Nothing Then DialogAnswerer.Find(iForm, "txtText").Text = iText
                   If iFolder IsNot Nothing Then DialogAnswerer.Find(iForm, "txtFolder").Text = iFolder
                   Press(iForm, "OK")
               End Sub
    End Function

    ''' <summary>
    ''' One shared action is enough because it keeps no state; each queued Cancel answers one
    ''' dialog.
    ''' </summary>
    Private Shared ReadOnly Cancel As Action(Of Form) = DialogAnswerer.Click("Cancel")

    ''' <summary>Answers Mono's file dialog: the file name goes into its editable combo box, then Save/Open.</summary>
    Private Shared Function ChooseFile(ByVal iFile As String) As Action(Of Form)
        Return Sub(ByVal iForm As Form)
                   ' Only the editable combo (DropDown style) receives the name; a DropDownList
                   ' combo, such as a file-type filter, rejects free text and is left alone.
                   For Each lBox In iForm.Controls.OfType(Of ComboBox)()
                       If lBox.DropDownStyle = ComboBoxStyle.DropDown Then lBox.Text = iFile
                   Next
                   ' A dialog without a Save button is taken to be an open dialog, so the same
                   ' answer serves both kinds.
                   Press(iForm, If(DialogAnswerer.FindButton(iForm, "Save") Is Nothing, "Open", "Save"))
               End Sub
    End Function

    ''' <summary>
    ''' Stores one object of each type; later assertions compare against these ids and attributes,
    ''' e.g. OpenQuery returns Q1's infoprovider 0SD_C03.
    ''' </summary>
    Private Shared Sub Seed(ByVal iSystem As TestSystem)
        iSystem.Put("BTMP", "T70", "text=""Template 70""")
        iSystem.Put("HT", "T35", "text=""Old template""")
        iSystem.Put("QU", "Q1", "text=""Sales"" infoprovider=""0SD_C03""")
        iSystem.Put("VWQV", "V1", "text=""Sales view"" query=""Q1"" infoprovider=""0SD_C03""")
        iSystem.Put("BITM", "WI1", "text=""Item""")
    End Sub

    <Fact>
    Public Sub OpenDialogs_GiveTheChosenObjectBack()
        Using lSystem As New TestSystem()
            Seed(lSystem)
            Dim lListed As Integer
            ' Answers are used in the order the dialogs appear: T70, T35, Q1, V1, WI1 and Q1 for
            ' the six open calls, then the counting answer for OpenObjects, then WI1 and V1 for
            ' the two Select calls.
            Using lAnswer As New DialogAnswerer(Pick("T70"), Pick("T35"), Pick("Q1"), Pick("V1"), Pick("WI1"), Pick("Q1"),
                                                Sub(ByVal iForm As Form)
                                                    ' The list is counted before V1 is picked. The
                                                    ' expected 2 is the seeded query Q1 plus the seeded
                                                    ' view V1, the two types passed to OpenObjects.
                                                    lListed = CType(DialogAnswerer.Find(iForm, "lvwObjects"), ListView).Items.Count
                                                    Pick("V1")(iForm)
                                                End Sub,
                                                Pick("WI1"), Pick("V1"))
                Dim lName = "", lText = "", lMessage = "", lProvider = ""
                Assert.True(WADOSDialogues.OpenTemplate(lName, lMessage, Nothing))
                Assert.Equal("T70", lName)
                Assert.True(WADOSDialogues.OpenTemplate35(lName, lText, lMessage, Nothing))
                Assert.Equal("T35/Old template", lName & "/" & lText)
                Assert.True(WADOSDialogues.OpenQuery(lName, lProvider, Nothing))
                Assert.Equal("Q1/0SD_C03", lName & "/" & lProvider)
                Assert.True(WADOSDialogues.OpenView(lName, lText, Nothing))
                Assert.Equal("V1", lName)
                Assert.True(WADOSDialogues.OpenSimpleObject(BExObjectType.weblibitem, lName, Nothing))
                Assert.Equal("WI1", lName)
                Assert.True(WADOSDialogues.OpenSimpleObject(BExObjectType.query, lName, lText, Nothing))
                Assert.Equal("Q1/Sales", lName & "/" & lText)
                Dim lResult = WADOSDialogues.OpenObjects(Nothing, {BExObjectType.query, BExObjectType.view})
                Assert.Equal(2, lListed)
                Assert.Equal(BExObjectType.view, lResult.SelectedObjectInfo.ObjType)
                Assert.True(WADOSDialogues.SelectWebLibItemFromOpenDialog(lName, lText, Nothing))
                Assert.Equal("WI1/Item", lName & "/" & lText)
                Assert.True(WADOSDialogues.SelectQueryOrViewFromOpenDialog(BExObjectType.view, lName, lText, lProvider, Nothing))
                Assert.Equal("V1/Sales view/0SD_C03", lName & "/" & lText & "/" & lProvider)
                Assert.Empty(lAnswer.Unexpected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OpenDialogs_LogOnFirstWhenNotConnected()
        Using lSystem As New TestSystem()
            Seed(lSystem)
            ' Once disconnected, InitRfcConnection(False) reports no connection. The open call
            ' below still succeeds with its single answer, leaves the message empty and connects.
            TestSystem.Disconnect()
            Assert.False(WADOSDialogues.InitRfcConnection(False))
            Using lAnswer As New DialogAnswerer(Pick("T70"))
                Dim lName = "", lMessage = ""
                Assert.True(WADOSDialogues.OpenTemplate(lName, lMessage, Nothing))
                Assert.Equal("T70", lName)
                Assert.Equal("", lMessage)
                Assert.True(CommunicationFactory.Connected)
                Assert.Empty(lAnswer.Unexpected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OpenDialogs_CancelLeavesTheCallersValues()
        Using lSystem As New TestSystem()
            Seed(lSystem)
            ' There is one Cancel for each of the five calls below, and each call returns False or
            ' Nothing.
            Using lAnswer As New DialogAnswerer(Cancel, Cancel, Cancel, Cancel, Cancel)
                Dim lName = "KEEP", lText = "Kept", lProvider = "IP", lMessage = ""
                Assert.False(WADOSDialogues.OpenTemplate(lName, lMessage, Nothing))
                Assert.False(WADOSDialogues.OpenQuery(lName, lProvider, Nothing))
                Assert.False(WADOSDialogues.OpenSimpleObject(BExObjectType.query, lName, lText, Nothing))
                Assert.False(WADOSDialogues.SelectQueryOrViewFromOpenDialog(BExObjectType.query, lName, lText, lProvider, Nothing))
                Assert.Null(WADOSDialogues.OpenObjects(Nothing, {BExObjectType.query}))
                ' Cancelling leaves every ByRef argument exactly as the caller passed it,
                ' including the empty message.
                Assert.Equal("KEEP/Kept/IP/", lName & "/" & lText & "/" & lProvider & "/" & lMessage)
                ' No queued answer is left over, so the five calls together showed exactly five
                ' dialogs.
                Assert.Equal(0, lAnswer.Pending)
                Assert.Empty(lAnswer.Unexpected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OpenSimpleObject_AlternativeModesRunTheSmallDialogPrefilled()
        SetRegistry("OPENSAVESERVICECFG_QU", "Alternative")
        SetRegistry("OPENSAVESERVICECFG_VWQV", "OpenSavePostCorrection")
        ' The value name carries the numeric value of the enum member, so the prefill keys follow
        ' BExObjectType's numbering.
        SetRegistry("OPEN_TECHNAME_" & CInt(BExObjectType.query), "REG_NAME")
        SetRegistry("OPEN_TECHNAME_TEXT_" & CInt(BExObjectType.query), "Registry text")
        Using lSystem As New TestSystem()
            Seed(lSystem)
            Dim lShown As String = ""
            ' Records the small dialog's name and its prefilled fields, then accepts them
            ' unchanged with OK.
            Using lAnswer As New DialogAnswerer(Sub(ByVal iForm As Form)
                                                    lShown = iForm.Name & ":" & DialogAnswerer.Find(iForm, "txtTechName").Text & "/" & DialogAnswerer.Find(iForm, "txtTextLG").Text
                                                    DialogAnswerer.Click("OK")(iForm)
                                                End Sub,
                                                Cancel, Cancel, Pick("MY_VIEW"), Pick("AC_1"))
                Dim lName = "", lText = "Caller text"
                Assert.True(WADOSDialogues.OpenSimpleObject(BExObjectType.query, lName, lText, Nothing))
                ' The technical name comes from the registry prefill, while the long text keeps
                ' the caller's text.
                Assert.Equal("WADdlgFakeOpen:REG_NAME/Caller text", lShown)
                Assert.Equal("REG_NAME/Caller text", lName & "/" & lText)
                lName = "MY_Q"
                ' On Cancel, lName keeps the MY_Q that was set just before the call.
                Assert.False(WADOSDialogues.OpenSimpleObject(BExObjectType.query, lName, lText, Nothing))
                Assert.Equal("MY_Q", lName)
                ' OpenSavePostCorrection: the service's dialog first, on its Cancel the small one.
                Assert.True(WADOSDialogues.OpenSimpleObject(BExObjectType.view, lName, lText, Nothing))
                Assert.Equal("MY_VIEW", lName)
                ' A type the service does not hold goes to the small dialog without any setting.
                Assert.True(WADOSDialogues.OpenSimpleObject(BExObjectType.AnalyzerControl, lName, lText, Nothing))
                Assert.Equal("AC_1", lName)
                Assert.Empty(lAnswer.Unexpected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SaveDialogs_GiveTheSaveContextOfTheChoice()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "EXISTING", "text=""Old""")
            Dim lProposed As String = ""
            ' Answer order: the template save dialog, where the lower-case existing name is typed;
            ' Yes to the question the existing name raises; the recorder for the new web item's
            ' proposal; Cancel for the second template save; the publish dialog with role ROLE2.
            Using lAnswer As New DialogAnswerer(Pick("existing", "Overwritten", "ROLE1"), DialogAnswerer.Click("Yes"),
                                                Sub(ByVal iForm As Form)
                                                    lProposed = DialogAnswerer.Find(iForm, "txtTechName").Text & "|" & DialogAnswerer.Find(iForm, "txtText").Text
                                                    DialogAnswerer.Click("OK")(iForm)
                                                End Sub,
                                                Cancel, Pick("PUB", Nothing, "ROLE2"))
                Dim lContext = WADOSDialogues.CallSaveDialogForTemplate("NEW_T", "New text", Nothing)
                ' The context holds the upper-case id EXISTING of the stored object, not the typed
                ' lower-case name, and Overwrite is True after the Yes.
                Assert.Equal("ObjType=HT TechName=EXISTING Text=Overwritten Role=ROLE1 Node= Overwrite=True", lContext.ToString)
                Assert.True(WADOSDialogues.PostProcessSaveAsNew(lContext))
                Dim lItem = WADOSDialogues.CallSaveDialogforNewWebLibItem(Nothing)
                ' The proposal is built from the current time: BITM_ followed by 8 and 6 digits,
                ' and the same suffix in the text, e.g. BITM_20240101_120000.
                Assert.Matches("^BITM_\d{8}_\d{6}\|Web Item _\d{8}_\d{6}$", lProposed)
                ' OK was clicked without editing, so the context's TechName and Text are exactly
                ' the proposed ones.
                Assert.Equal("ObjType=IT TechName=" & lProposed.Replace("|", " Text=") & " Role= Node= Overwrite=False", lItem.ToString)
                Assert.Null(WADOSDialogues.CallSaveDialogForTemplate("NEW_T", "New text", Nothing))
                WADOSDialogues.DoPublishObject(BExObjectType.Template, "PUB", "Published", Nothing, "Publish")
                Assert.Equal(0, lAnswer.Pending)
                Assert.Empty(lAnswer.Unexpected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GetHistoryTemplateList_GivesTheTemplatesOpenedAndSavedNewestFirst()
        Using lSystem As New TestSystem()
            Seed(lSystem)
            ' T70 answers the open dialog and SAVED_T answers the save dialog, replacing the
            ' proposed name X.
            Using lAnswer As New DialogAnswerer(Pick("T70"), Pick("SAVED_T", "Saved"))
                Dim lName = "", lMessage = ""
                Assert.True(WADOSDialogues.OpenTemplate(lName, lMessage, Nothing))
                Assert.True(WADOSDialogues.PostProcessSaveAsNew(WADOSDialogues.CallSaveDialogForTemplate("X", "", Nothing)))
                Dim lRows = WADOSDialogues.GetHistoryTemplateList().Rows
                ' The object saved last comes first, and its OBJTYPE reads 3.
                Assert.Equal("SAVED_T/Saved/3", lRows(0)("TECHNAME") & "/" & lRows(0)("DESCRIPTION") & "/" & lRows(0)("OBJTYPE"))
                Assert.Equal("T70/Template 70", lRows(1)("TECHNAME") & "/" & lRows(1)("DESCRIPTION"))
                Assert.Empty(lAnswer.Unexpected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FileDialogs_GiveTheChosenFileFalseOnCancel()
        Using lSystem As New TestSystem()
            Dim lExisting = lSystem.TempFile("in.htm")
            File.WriteAllText(lExisting, "<html/>")
            Dim lTarget = lSystem.TempFile("out.htm")
            ' Answer order: the target file for both target calls, the existing file for both
            ' source calls, and Cancel for the last source call.
            Using lAnswer As New DialogAnswerer(ChooseFile(lTarget), ChooseFile(lTarget), ChooseFile(lExisting), ChooseFile(lExisting), Cancel)
                Dim lFile = "", lFormat As WADOutputFormat.EnumFormats
                Assert.True(WADOSDialogues.GetTargetFilename(lFile, "Export", "html"))
                Assert.Equal(lTarget, lFile)
                lFile = ""
                Assert.True(WADOSDialogues.GetTargetFilenameOutputFormat(lFile, lFormat, "Export"))
                ' The output format is given back as HTML for the chosen .htm target.
                Assert.Equal(lTarget & "/HTML", lFile & "/" & lFormat.ToString)
                lFile = ""
                Assert.True(WADOSDialogues.GetSourceFilenameInputFormat(lFile, lFormat, "Import"))
                Assert.Equal(lExisting, lFile)
                lFile = ""
                Assert.True(WADOSDialogues.GetSourceFilename(lFile, "Import", "htm"))
                Assert.Equal(lExisting, lFile)
                lFile = "KEEP"
                ' A cancelled file dialog returns False and leaves the caller's file name
                ' unchanged.
                Assert.False(WADOSDialogues.GetSourceFilename(lFile, "Import", "htm"))
                Assert.Equal("KEEP", lFile)
                Assert.Empty(lAnswer.Unexpected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ShowUseList_ShowsTheObjectsThatUseTheObject()
        ' No TestSystem is opened here, because ShowUseList is given its rows directly.
        Dim lUseList As New RZX2.RSZW_USELISTTable
        lUseList.Add(New RZX2.RSZW_USELIST With {.REFOBJTYPE = "BTMP", .REFOBJID = "SALES", .REFOBJTEXT = "Sales overview"})
        lUseList.Add(New RZX2.RSZW_USELIST With {.REFOBJTYPE = "BTMP", .REFOBJID = "COSTS", .REFOBJTEXT = "Costs"})
        Dim lShown As New List(Of String)
        Using lAnswer As New DialogAnswerer(Sub(ByVal iForm As Form)
                                                lShown.Add(DialogAnswerer.Find(iForm, "lblObject").Text)
                                                ' Sub-item 1 holds the referring object's id and
                                                ' sub-item 2 its text, listed in the order the rows
                                                ' were added.
                                                For Each lRow As ListViewItem In CType(DialogAnswerer.Find(iForm, "lvwUseList"), ListView).Items
                                                    lShown.Add(lRow.SubItems(1).Text & ":" & lRow.SubItems(2).Text)
                                                Next
                                                DialogAnswerer.Click("Close")(iForm)
                                            End Sub)
            WADOSDialogues.ShowUseList("BITM", "WI1", "Item", lUseList)
            Assert.Equal({"BITM WI1 Item", "SALES:Sales overview", "COSTS:Costs"}, lShown)
            Assert.Empty(lAnswer.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub CallOpenDialogAndLaunch_LaunchesTheChosenQueryOrView()
        Using lSystem As New TestSystem()
            Seed(lSystem)
            lSystem.Put("QU", "Q2", "text=""No provider""")
            ' Answer order: Q1 and V1 for the first two launches; Q2, then OK for the message
            ' about the missing InfoProvider; Cancel for the last call.
            Using lAnswer As New DialogAnswerer(Pick("Q1"), Pick("V1"), Pick("Q2"), DialogAnswerer.Click("OK"), Cancel)
                WADBackendUIServices.CallOpenDialogAndLaunchViewSaveWebDialogFor("QU", Nothing)
                ' The launch URL carries the query's id and the InfoProvider stored with it.
                Assert.Equal("http://127.0.0.1:8000/bi/run?QUERY=Q1&INFOPROVIDER=0SD_C03", BExURLServices.LastLaunchedUrl)
                WADBackendUIServices.CallOpenDialogAndLaunchViewSaveWebDialogFor("VWQV", Nothing)
                Assert.Equal("http://127.0.0.1:8000/bi/run?QUERYVIEW=V1", BExURLServices.LastLaunchedUrl)
                ' A query without InfoProvider: the code's message (answered by OK), nothing launched.
                WADBackendUIServices.CallOpenDialogAndLaunchViewSaveWebDialogFor("QU", Nothing)
                ' After the Q2 call only the final Cancel is still queued, so that call used
                ' exactly the pick and the OK.
                Assert.Equal(1, lAnswer.Pending)
                WADBackendUIServices.CallOpenDialogAndLaunchViewSaveWebDialogFor("QU", Nothing)
                ' The URL is still V1's, so neither the Q2 call nor the cancelled call launched
                ' anything.
                Assert.Equal("http://127.0.0.1:8000/bi/run?QUERYVIEW=V1", BExURLServices.LastLaunchedUrl)
                Assert.Empty(lAnswer.Unexpected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OpenDialogMode_RegistryValueOverridesTheDefault()
        SetRegistry("OPENSAVESERVICECFG_AC", "OpenSaveService")
        ' A value that names no mode is written on purpose, to show that such a value shows no
        ' dialog.
        SetRegistry("OPENSAVESERVICECFG_QU", "2")
        SetRegistry("OPENSAVESERVICECFG_IT", "1")
        Using lSystem As New TestSystem()
            Dim lForms As New List(Of String)
            ' Each dialog's form name is recorded before it is cancelled, so every call returns
            ' False whatever mode it ran in.
            Dim lNote As Action(Of Form) = Sub(ByVal iForm As Form)
                                               lForms.Add(iForm.Name)
                                               Cancel(iForm)
                                           End Sub
            Using lAnswer As New DialogAnswerer(lNote, lNote, lNote, lNote)
                Dim lName = "", lText = ""
                For Each lType In {BExObjectType.AnalyzerControl, BExObjectType.query, BExObjectType.view, BExObjectType.weblibitem}
                    Assert.False(WADOSDialogues.OpenSimpleObject(lType, lName, lText, Nothing))
                Next
                ' AC: the service after all; QU: 2 names no mode, so no dialog; VWQV: no value, the default; IT: Alternative.
                Assert.Equal({"OSDialog", "OSDialog", "WADdlgFakeOpen"}, lForms)
                Assert.Empty(lAnswer.Unexpected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NotSupported70Types_NeverReachTheService()
        Using lSystem As New TestSystem()
            Using lAnswer As New DialogAnswerer(Pick("AQ_1"))
                Dim lName = "", lText = ""
                ' AnalyzerQuery returns Nothing from OpenObject and False from OpenSimpleObject,
                ' and the single queued answer is still pending, so neither call showed a dialog.
                Assert.Null(WADOSDialogues.OpenObject(Nothing, BExObjectType.AnalyzerQuery))
                Assert.False(WADOSDialogues.OpenSimpleObject(BExObjectType.AnalyzerQuery, lName, lText, Nothing))
                Assert.Equal(1, lAnswer.Pending)
                ' With post-correction set for AQ, the same call now reaches the small dialog, and
                ' the pending pick answers it.
                SetRegistry("OPENSAVESERVICECFG_AQ", "OpenSavePostCorrection")
                Assert.True(WADOSDialogues.OpenSimpleObject(BExObjectType.AnalyzerQuery, lName, lText, Nothing))
                Assert.Equal("AQ_1", lName)
                Assert.Empty(lAnswer.Unexpected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SaveContext_GoesToTheServiceAndBackUnchanged()
        Using lSystem As New TestSystem()
            ' The object is stored with only its id, so the save post-processing has an existing
            ' object to work on.
            lSystem.Put("BTMP", "CTX_T")
            Dim lContext As New WADObjectSaveContext("CTX_T", "Ctx text", "ROLE", "NODE", False)
            ' Turning the context into the service's result and back keeps every field, as the
            ' identical ToString shows.
            Assert.Equal(lContext.ToString, New WADObjectSaveContext(lContext.ToOSSaveAsNewResult()).ToString)
            ' This overload takes the object type first. Nothing for text, role and node comes
            ' back as empty strings, and Overwrite stays True.
            Dim lBare As New WADObjectSaveContext("IT", "CTX_I", Nothing, Nothing, Nothing, True)
            Assert.Equal("ObjType=IT TechName=CTX_I Text= Role= Node= Overwrite=True", New WADObjectSaveContext(lBare.ToOSSaveAsNewResult()).ToString)
            Assert.True(WADOSDialogues.PostProcessSaveAsNew(lContext))
            Assert.True(WADOSDialogues.PostProcessSaveAsNew(lBare))
        End Using
    End Sub

    <Fact>
    Public Sub OpenSaveService_RecordsRolesOnTheServer_GivesTheChosenNameBack_AndListsNoUnknownType()
        Using lSystem As New TestSystem()
            Seed(lSystem)
            Dim lFile = lSystem.TempFile("up.htm")
            File.WriteAllText(lFile, "<bi:bisp xmlns=""http://www.w3.org/1999/xhtml"" xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp""><html/></bi:bisp>")
            Dim lButtonsBelowRole As Boolean
            Dim lListed As Integer = -1
            ' Answer order: the first publish with ROLE_P; Cancel for the second publish; the
            ' upload save dialog; and the list counter for the open dialog of type XYZ.
            Using lAnswer As New DialogAnswerer(Pick("T70", Nothing, "ROLE_P"), Cancel,
                                                Sub(ByVal iForm As Form)
                                                    ' Checks the layout: the OK button's top edge lies
                                                    ' at or below the folder field, so the buttons sit
                                                    ' below the role entry.
                                                    lButtonsBelowRole = DialogAnswerer.Find(iForm, "btnOK").Top >= DialogAnswerer.Find(iForm, "txtFolder").Bottom
                                                    Pick("UP_DLG", "Uploaded", "ROLE_U")(iForm)
                                                End Sub,
                                                Sub(ByVal iForm As Form)
                                                    lListed = CType(DialogAnswerer.Find(iForm, "lvwObjects"), ListView).Items.Count
                                                    Cancel(iForm)
                                                End Sub)
                WADOSDialogues.DoPublishObject(BExObjectType.Template, "T70", "Template 70", Nothing, "Publish")
                WADOSDialogues.DoPublishObject(BExObjectType.Template, "T70", "Template 70", Nothing, "Publish")
                Dim lName = ""
                Assert.True(WADBackendUIServices.DoUI_UploadTemplateFromFile_OS(lFile, lName, Nothing))
                Assert.Equal("UP_DLG", lName)
                Assert.True(lButtonsBelowRole)
                ' An unknown type gives Nothing, and its open dialog lists no objects.
                Assert.Null(WADOSDialogues.OpenObject(Nothing, "XYZ"))
                Assert.Equal(0, lListed)
                Assert.Empty(lAnswer.Unexpected)
            End Using
            ' Read after the answerer is disposed. Only the first publish and the upload recorded
            ' a role, each with an empty node; the cancelled publish added none.
            Assert.Equal({"BTMP/T70/ROLE_P/", "BTMP/UP_DLG/ROLE_U/"}, lSystem.RoleRefs())
        End Using
    End Sub
End Class
