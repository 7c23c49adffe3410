Imports System.Windows.Forms
Imports com.sap.bi.et.wad.WADBackend
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.WADConst
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.common.BExSB.BExSBMsg

''' <summary>Web templates on the server: load, copy, import, download, upload, save, export, close.</summary>
Public Class TemplateTests

    ''' <summary>
    ''' cHead and cTail wrap a body in a bisp document whose only p element holds the text, so a
    ''' test builds a source by concatenation and reads the text back through P.
    ''' </summary>
    Private Const cHead As String = "<bi:bisp xmlns=""http://www.w3.org/1999/xhtml"" xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp""><html><body><p>"
    Private Const cTail As String = "</p></body></html></bi:bisp>"
    Private Const cSource As String = cHead & "Hello" & cTail
    ''' <summary>
    ''' Header attributes that Put stores for T1; the load test compares TechName, TxtLG, Owner,
    ''' LastChangedBy and LastChangedOn with these values, and the save test checks that owner
    ''' survives while changedby is replaced.
    ''' </summary>
    Private Const cT1 As String = "text=""Sales"" owner=""ANNA"" changedby=""BEN"" changedon=""20240102030405"""
    ''' <summary>
    ''' A language text element stored beside the header; after SaveTemplate its txtlg must still be
    ''' "Sales title", which shows the save keeps texts it does not change.
    ''' </summary>
    Private Const cT1Texts As String = "<text id=""TITLE"" langu=""EN"" txtlg=""Sales title""/>"

    ''' <summary>The p text of a template source or model.</summary>
    Private Shared Function P(ByVal iXml As String) As String
        ' LoadXml throws on XML that is not well formed, so every source passed here must parse
        ' and must contain a p element.
        Dim lDoc As New XmlDocument
        lDoc.LoadXml(iXml)
        ' Matching on local-name() finds the p despite the XHTML default namespace that cHead
        ' declares; a plain "//p" would match nothing.
        Return lDoc.SelectSingleNode("//*[local-name()='p']").InnerText
    End Function

    ''' <summary>
    ''' Reads the model held in memory through the WebTemplate cast, not what the server stores, so
    ''' it shows unsaved edits.
    ''' </summary>
    Private Shared Function P(ByVal iTemplate As IWebTemplate) As String
        Return P(CType(iTemplate, WebTemplate).XML.OuterXml)
    End Function

    ''' <summary>
    ''' Reads the source element of the stored object directly from the test system, independent of
    ''' any open template.
    ''' </summary>
    Private Shared Function StoredSource(ByVal iSystem As TestSystem, ByVal iId As String) As String
        Return iSystem.Stored("BTMP", iId).SelectSingleNode("source").InnerText
    End Function

    ''' <summary>
    ''' Mode "E" is the default; in the lock strings below the mode is the last segment
    ''' ("BTMP/T1/DEVELOPER/E"). A failed load yields Nothing, which CType passes through, so
    ''' callers can assert Null.
    ''' </summary>
    Private Shared Function Load(ByVal iName As String, Optional ByVal iMode As String = "E", Optional ByVal iAsCopy As Boolean = False) As WebTemplate
        Return CType(WADBackendTemplateServices.LoadTemplateBW(iName, iMode, WebTemplateFactory.DefInstance, "", True, iAsCopy), WebTemplate)
    End Function

    ''' <summary>Fills the open/save dialog (a name of "" keeps the proposed one) and clicks OK.</summary>
    Private Shared Sub Answer(ByVal iDialog As Form, ByVal iTechName As String, ByVal iText As String)
        ' An empty technical name leaves the dialog's proposed name in place, which the dated-name
        ' case in the prompt test relies on.
        If iTechName <> "" Then DialogAnswerer.Find(iDialog, "txtTechName").Text = iTechName
        DialogAnswerer.Find(iDialog, "txtText").Text = iText
        ' Click only builds the action; the trailing call invokes it on this dialog at once.
        DialogAnswerer.Click("OK")(iDialog)
    End Sub

    <Fact>
    Public Sub LoadTemplateBW_GivesTheStoredTemplateLockedOrAsCopy()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "T1", cT1, cSource, cT1Texts)
            ' A missing template raises one message box; Pending of 0 shows the single OK action
            ' was taken.
            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"))
                Assert.Null(Load("NOPE"))
                Assert.Equal(0, lAnswer.Pending)
            End Using
            Assert.Equal(EnumBEXSBState.ERR, BExSBMgr.CurrentState)

            ' The lower-case "t1" still resolves to "T1". A copy is new and takes no lock, so
            ' Locks stays empty until the editing load below.
            Dim lCopy = Load("t1", "E", True)
            Assert.Equal("T1", lCopy.TechName)
            Assert.True(lCopy.IsNew)
            Assert.Empty(lSystem.Locks())

            Dim lTemplate = Load("T1")
            Assert.Equal("Hello", P(lTemplate))
            Assert.Equal({"T1", "Sales", "ANNA", "BEN", "20240102030405"}, {lTemplate.TechName, lTemplate.TxtLG, lTemplate.Owner, lTemplate.LastChangedBy, lTemplate.LastChangedOn})
            Assert.Equal({True, False, False}, {lTemplate.BEknown, lTemplate.IsNew, lTemplate.IsModified})
            ' Only the editing load locks; the lock key is object type, name, user and mode.
            Assert.Equal({"BTMP/T1/DEVELOPER/E"}, lSystem.Locks())
            Assert.Equal(EnumBEXSBState.OK, BExSBMgr.CurrentState)
        End Using
    End Sub

    <Fact>
    Public Sub CreateTemplateAsCopy_TakesTheParentFromTheServerOrFromMemory()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "T1", cT1, cSource)
            ' The copy comes from the server, gets the new text, takes no lock and is the only
            ' template registered with the factory.
            Dim lCopy = WADBackendTemplateServices.CreateTemplateAsCopy("T1", "Copy text")
            Assert.Equal({"Hello", "Copy text"}, {P(lCopy), lCopy.TxtLG})
            Assert.Equal({lCopy}, WebTemplateFactory.AllTemplates)
            Assert.Empty(lSystem.Locks())

            Dim lParent = Load("T1")
            ' The parent's p is changed only in memory, never saved.
            lParent.XML.SelectSingleNode("//*[local-name()='p']").InnerText = "Unsaved"
            ' Once the parent is open, the copy is taken from the model in memory, so it shows
            ' "Unsaved" rather than the server's "Hello".
            Dim lCopy2 = WADBackendTemplateServices.CreateTemplateAsCopy("T1", "Second copy")
            Assert.Equal({"Unsaved", "Second copy"}, {P(lCopy2), lCopy2.TxtLG})
        End Using
    End Sub

    <Fact>
    Public Sub ImportTemplateFromFile_NamesTheTemplateAfterTheFileAndLocksAServerNamesake()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "T1", cT1, cSource)
            Dim lFile = lSystem.TempFile("report.v2.htm")
            File.WriteAllText(lFile, cHead & "From file" & cTail)

            ' With no name given, the name comes from the file: "report.v2.htm" becomes "REPORT",
            ' the part before the first dot, upper-cased.
            Dim lNew = WADBackendTemplateServices.ImportTemplateFromFile(lFile, "", WebTemplateFactory.DefInstance)
            Assert.Equal({"REPORT", "From file"}, {lNew.TechName, P(lNew)})
            Assert.Equal({True, True, True}, {lNew.IsNew, lNew.IsModified, lNew.SrcFile})

            ' With a name the server knows, the header (text "Sales") comes from the server and
            ' the content from the file. The template is not new but modified, and the server
            ' object is locked in mode X.
            Dim lKnown = WADBackendTemplateServices.ImportTemplateFromFile(lFile, "T1", WebTemplateFactory.DefInstance)
            Assert.Equal({"T1", "Sales", "From file"}, {lKnown.TechName, lKnown.TxtLG, P(lKnown)})
            Assert.Equal({False, True}, {lKnown.IsNew, lKnown.IsModified})
            Assert.Equal({"BTMP/T1/DEVELOPER/X"}, lSystem.Locks())
        End Using
    End Sub

    <Fact>
    Public Sub DownloadTemplate_WritesTheServerSourceToTheFile()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "T1", cT1, cSource)
            Dim lFile = lSystem.TempFile("down.htm")
            ' A download writes the stored source byte for byte, opens no template and takes no
            ' lock.
            Assert.True(WADBackendTemplateServices.DownloadTemplate("T1", lFile))
            Assert.Equal(cSource, File.ReadAllText(lFile))
            Assert.Empty(WebTemplateFactory.AllTemplates)
            Assert.Empty(lSystem.Locks())
            Assert.Equal(EnumBEXSBState.OK, BExSBMgr.CurrentState)
        End Using
    End Sub

    <Fact>
    Public Sub DoUploadTemplate_StoresTheChosenFileUnderTheChosenNameAndText()
        Using lSystem As New TestSystem()
            Dim lFile = lSystem.TempFile("up.htm")
            File.WriteAllText(lFile, cHead & "Uploaded" & cTail)
            ' Two actions in order: the first answers the file-open dialog, the second the save
            ' dialog that names the upload.
            Using lAnswer As New DialogAnswerer(
                    Sub(ByVal iForm As Form)
                        ' Mono's file dialog: the file name box is the editable combo box.
                        For Each lBox In iForm.Controls
                            ' lBox is typed Object by the For Each, so DropDownStyle binds late;
                            ' AndAlso makes sure it is read only on a ComboBox.
                            If TypeOf lBox Is ComboBox AndAlso lBox.DropDownStyle = ComboBoxStyle.DropDown Then lBox.Text = lFile
                        Next
                        DialogAnswerer.FindButton(iForm, "Open").PerformClick()
                    End Sub,
                    Sub(ByVal iForm As Form) Answer(iForm, "up1", "Uploaded text"))
                WADBackendUIServices.DoUploadTemplate(Nothing)
                Assert.Empty(lAnswer.Unexpected)
            End Using
            ' The name typed as "up1" is stored as "UP1".
            Assert.Equal("Uploaded", P(StoredSource(lSystem, "UP1")))
            Assert.Equal("Uploaded text", lSystem.Stored("BTMP", "UP1").GetAttribute("text"))

            Dim lNoXml = lSystem.TempFile("noxml.htm")
            File.WriteAllText(lNoXml, "<html><p>not closed</html>")
            ' A source that does not parse as XML is refused before anything is stored, and no
            ' lock is left behind.
            Assert.False(WADBackendTemplateServices.UploadTemplate(lNoXml, New WADObjectSaveContext("T2", "No", "", "", True)))
            Assert.Null(lSystem.Stored("BTMP", "T2"))
            Assert.Empty(lSystem.Locks())

            ' Without overwrite an existing name is refused; a new one is stored in upper case.
            Dim lUp = lSystem.TempFile("up3.htm")
            File.WriteAllText(lUp, cSource)
            ' The last argument turns overwrite off; "t3" is stored under "T3".
            Assert.True(WADBackendTemplateServices.UploadTemplate(lUp, New WADObjectSaveContext("t3", "Third", "", "", False)))
            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"))
                ' A second upload to the same name fails after one OK message and leaves the first
                ' text, "Third", in place.
                Assert.False(WADBackendTemplateServices.UploadTemplate(lUp, New WADObjectSaveContext("T3", "Again", "", "", False)))
                Assert.Equal(0, lAnswer.Pending)
            End Using
            Assert.Equal({"T3", "Third"}, {lSystem.Stored("BTMP", "T3").GetAttribute("id"), lSystem.Stored("BTMP", "T3").GetAttribute("text")})
        End Using
    End Sub

    <Fact>
    Public Sub ImportAndLoad_OfNoXml_LeaveNoTemplateOpen()
        Using lSystem As New TestSystem()
            Dim lFile = lSystem.TempFile("t9.htm")
            File.WriteAllText(lFile, "<html><p>not closed</html>")
            ' An import that fails to parse returns Nothing and leaves no template registered.
            Assert.Null(WADBackendTemplateServices.ImportTemplateFromFile(lFile, "", WebTemplateFactory.DefInstance))
            Assert.Empty(WebTemplateFactory.AllTemplates)
            File.WriteAllText(lFile, cSource)
            ' Once the file parses, the same import names the template "T9" after "t9.htm".
            Assert.Equal("T9", WADBackendTemplateServices.ImportTemplateFromFile(lFile, "", WebTemplateFactory.DefInstance).TechName)

            lSystem.Put("BTMP", "BAD", "text=""Bad""", "<p>not closed")
            ' A stored source that does not parse also gives Nothing, and only T9 stays open.
            Assert.Null(Load("BAD"))
            Assert.Single(WebTemplateFactory.AllTemplates)
        End Using
    End Sub

    <Fact>
    Public Sub SaveTemplate_StoresTextsAndStampsAndSaveAsMovesTheLock()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "T1", cT1 & " version=""1""", cSource, cT1Texts & "<headtext langu=""DE"" txtlg=""Umsatz""/>")
            Dim lTemplate = Load("T1")
            lTemplate.TxtLG = "Changed"
            ' The save context is built from the template itself, so the name and text sent are
            ' the template's own.
            Assert.True(WADBackendTemplateServices.SaveTemplate(lTemplate, New WADObjectSaveContext(lTemplate), " "))
            Dim lStored = lSystem.Stored("BTMP", "T1")
            ' What the save does not send stays: the version and the head texts of other languages.
            Assert.Equal({"1", "Umsatz"}, {lStored.GetAttribute("version"), lStored.SelectSingleNode("headtext[@langu='DE']/@txtlg").Value})
            ' The save writes the new text and the current user as changedby, keeps the owner and
            ' the English text, and the template's stamps are then read back from what was stored.
            Assert.Equal({"Changed", "ANNA", "DEVELOPER", "Sales title"}, {lStored.GetAttribute("text"), lStored.GetAttribute("owner"), lStored.GetAttribute("changedby"), lStored.SelectSingleNode("text/@txtlg").Value})
            Assert.Equal({"ANNA", "DEVELOPER", lStored.GetAttribute("changedon")}, {lTemplate.Owner, lTemplate.LastChangedBy, lTemplate.LastChangedOn})
            Assert.Equal({False, False, True}, {lTemplate.IsModified, lTemplate.IsNew, lTemplate.BEknown})
            Assert.Equal("Hello", P(StoredSource(lSystem, "T1")))

            ' Save-as renames the open template and stores it as T2. The only lock left is on T2
            ' in mode X, so T1's lock is released.
            Assert.True(WADBackendTemplateServices.SaveTemplateAs(lTemplate, New WADObjectSaveContext("T2", "Second", "", "", False)))
            Assert.Equal({"T2", "Second"}, {lTemplate.TechName, lSystem.Stored("BTMP", "T2").GetAttribute("text")})
            Assert.Equal({"BTMP/T2/DEVELOPER/X"}, lSystem.Locks())
            Assert.Equal(EnumBEXSBState.OK, BExSBMgr.CurrentState)
        End Using
    End Sub

    <Fact>
    Public Sub PromptSaveTemplate_AsksYesNoCancelAndSavesANewTemplateUnderADatedName()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "T1", cT1, cSource)
            Dim lTemplate = Load("T1")
            ' The queued answers are used in order: No, Cancel, Yes. The first call finds nothing
            ' modified and shows no prompt, so "No" goes to the second call.
            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("No"), DialogAnswerer.Click("Cancel"), DialogAnswerer.Click("Yes"))
                Assert.Equal(GlobalConst.PromptSaveTemplateResult.NotModified, WADBackendUIServices.PromptSaveTemplateIfNecessary(lTemplate))
                lTemplate.TxtLG = "Changed"
                Assert.Equal(GlobalConst.PromptSaveTemplateResult.NotSaved, WADBackendUIServices.PromptSaveTemplateIfNecessary(lTemplate))
                Assert.Equal(GlobalConst.PromptSaveTemplateResult.Cancel, WADBackendUIServices.PromptSaveTemplateIfNecessary(lTemplate))
                ' After No and Cancel, nothing has reached the server.
                Assert.Equal("Sales", lSystem.Stored("BTMP", "T1").GetAttribute("text"))
                ' PromptSaveTemplateAlways prompts even without a check for changes; "Yes" saves.
                Assert.Equal(GlobalConst.PromptSaveTemplateResult.Saved, WADBackendUIServices.PromptSaveTemplateAlways(lTemplate))
                Assert.Empty(lAnswer.Unexpected)
            End Using
            Assert.Equal("Changed", lSystem.Stored("BTMP", "T1").GetAttribute("text"))

            Dim lFile = lSystem.TempFile("new.htm")
            File.WriteAllText(lFile, cSource)
            Dim lNew = WADBackendTemplateServices.ImportTemplateFromFile(lFile, "", WebTemplateFactory.DefInstance)
            ' Saving a new template first asks Yes/No and then opens the save dialog, where the
            ' proposed name is kept and only the text is set.
            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("Yes"), Sub(ByVal iForm As Form) Answer(iForm, "", "New one"))
                Assert.Equal(GlobalConst.PromptSaveTemplateResult.Saved, WADBackendUIServices.PromptSaveTemplateIfNecessary(lNew))
                Assert.Empty(lAnswer.Unexpected)
            End Using
            ' The kept proposal is "BTMP_" followed by eight digits, an underscore and six digits.
            Assert.Matches("^BTMP_\d{8}_\d{6}$", lNew.TechName)
            Assert.Equal("New one", lSystem.Stored("BTMP", lNew.TechName).GetAttribute("text"))
            ' After the save the template is no longer new, and its stored XML counts as
            ' unchanged.
            Assert.Equal({False, False}, {lNew.IsNew, lNew.isStoredXmlHasChanged})
        End Using
    End Sub

    <Fact>
    Public Sub ExportTemplateToFile_WritesTheLargeDataBackAndReportsAMissingFolder()
        Using lSystem As New TestSystem()
            ' 6,000 x's plus "!" give 6,001 characters.
            Dim lLarge = New String("x"c, 6000) & "!"
            lSystem.Put("BTMP", "L1", "text=""Large""", cHead & lLarge & cTail)
            Dim lTemplate = Load("L1")
            Dim lFile = lSystem.TempFile("export.htm")
            ' The export writes the whole text to the file, the large part included.
            Assert.True(WADBackendTemplateServices.ExportTemplateToFile(lTemplate, lFile, com.sap.bi.et.wad.conv.WADOutputFormat.EnumFormats.HTML))
            Assert.Equal(lLarge, P(File.ReadAllText(lFile)))

            ' TempFile("missing") is used only as a folder name that is never created, so the
            ' export path cannot be written.
            Dim lMissing = Path.Combine(lSystem.TempFile("missing"), "export.htm")
            Assert.False(WADBackendTemplateServices.ExportTemplateToFile(lTemplate, lMissing))
            ' The failure is reported in the status bar as an error whose text contains the path.
            Assert.Equal(EnumBEXSBState.ERR, BExSBMgr.CurrentState)
            Assert.Contains(lMissing, BExSBMgr.CurrentText)
        End Using
    End Sub

    <Fact>
    Public Sub CloseTemplate_ReleasesTheLock_AndTheSmallTemplateJobs()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "T1", cT1, cSource)
            Dim lTemplate = Load("T1")
            ' Closing releases the edit lock and removes the template from the factory's list.
            WADBackendTemplateServices.CloseTemplate(lTemplate)
            Assert.Empty(lSystem.Locks())
            Assert.Empty(WebTemplateFactory.AllTemplates)

            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"))
                ' The handler still works on a closed template; it shows one message whose caption
                ' is the application title, and Texts records that as "caption: control texts".
                WADBackendUIServices.HandleGetDocHTMLError(lTemplate)
                Assert.Equal(0, lAnswer.Pending)
                Assert.StartsWith(GlobalConst.AppTitle & ":", lAnswer.Texts(0))
            End Using

            Dim lName As String = Nothing, lText As String = Nothing
            ' "Call New ...()" is needed to call a method on a new instance as a statement. With
            ' base folder "C:\t\", "C:\t\ABC.htm" gives "ABC" as both name and text.
            Call New WADBackendTemplateServices().GetTemplateInfoFromFileName("C:\t\ABC.htm", lName, lText, "C:\t\")
            Assert.Equal({"ABC", "ABC"}, {lName, lText})
        End Using
    End Sub

    <Fact>
    Public Sub NonUnicodeSystem_SendsEntitiesAndLoadsTheTextBackUnchanged()
        ' The test system reports itself as not Unicode.
        Using lSystem As New TestSystem(iSystemXml:="<system unicode=""false""/>")
            ' The text mixes Latin-1 letters, the euro sign, a character outside the BMP and two
            ' XML entities.
            Dim lText = "Gr" & ChrW(252) & ChrW(223) & "e " & ChrW(&H20AC) & " " & Char.ConvertFromUtf32(&H1F600) & " &amp; &lt;"
            Dim lFile = lSystem.TempFile("nu.htm")
            File.WriteAllText(lFile, cHead & lText & cTail)
            Dim lNew = WADBackendTemplateServices.ImportTemplateFromFile(lFile, "NU1", WebTemplateFactory.DefInstance)
            Assert.True(WADBackendTemplateServices.SaveTemplateAs(lNew, New WADObjectSaveContext("NU1", "Non-Unicode", "", "", False)))
            Dim lStored = StoredSource(lSystem, "NU1")
            ' Each non-ASCII character is sent as a decimal character reference. The emoji becomes
            ' one reference, 128512 (0x1F600), rather than two surrogate halves.
            Assert.Contains("Gr&#252;&#223;e &#8364; &#128512;", lStored)
            Assert.DoesNotContain(CStr(ChrW(252)), lStored)

            ' Mode " " loads the template without the "E" edit lock, and the text is decoded back
            ' to the original characters, the entities included.
            Dim lLoaded = Load("NU1", " ")
            Assert.NotNull(lLoaded)
            Assert.Equal(P(cHead & lText & cTail), P(lLoaded))
        End Using
    End Sub

    <Fact>
    Public Sub LargeData_SavedAndLoadedBackUnchanged()
        Using lSystem As New TestSystem()
            ' Replacing each "d" by "data " gives 10,000 characters, plus "end": 10,003.
            Dim lLarge = New String("d"c, 2000).Replace("d", "data ") & "end"
            Dim lFile = lSystem.TempFile("large.htm")
            File.WriteAllText(lFile, cHead & lLarge & cTail)
            Dim lNew = WADBackendTemplateServices.ImportTemplateFromFile(lFile, "", WebTemplateFactory.DefInstance)
            ' Import takes the large text out of the model XML, yet save-as still stores it whole.
            Assert.DoesNotContain(lLarge, CType(lNew, WebTemplate).XML.OuterXml)
            Assert.True(WADBackendTemplateServices.SaveTemplateAs(lNew, New WADObjectSaveContext("L1", "Large", "", "", False)))
            Assert.Equal(lLarge, P(StoredSource(lSystem, "L1")))
            ' Closing releases the lock so the reload below starts clean.
            WADBackendTemplateServices.CloseTemplate(lNew)

            Dim lLoaded = Load("L1")
            Assert.DoesNotContain(lLarge, lLoaded.XML.OuterXml)
            lLoaded.TxtLG = "Large again"
            ' Saving only a header change writes the large text back unchanged, although the model
            ' in memory does not hold it.
            Assert.True(WADBackendTemplateServices.SaveTemplate(lLoaded, New WADObjectSaveContext(lLoaded), " "))
            Assert.Equal(lLarge, P(StoredSource(lSystem, "L1")))
        End Using
    End Sub

    <Fact>
    Public Sub NewerVersion_IsNotUpdatedAndTheOriginalSourceIsLoaded()
        Using lSystem As New TestSystem()
            Dim lLarge = New String("v"c, 5000)
            ' A stored template marked version 2, holding 5,000 characters of large data.
            lSystem.Put("BTMP", "V2", "text=""Newer"" version=""2""", cHead & lLarge & cTail)
            Dim lTemplate = Load("V2")
            Assert.NotNull(lTemplate)
            ' The update refused, the source is parsed again as it came, its large data taken out.
            Assert.DoesNotContain(lLarge, lTemplate.XML.OuterXml)
            ' The newer version loads as neither new nor modified, and the status stays OK.
            Assert.Equal({False, False}, {lTemplate.IsNew, lTemplate.IsModified})
            Assert.Equal(EnumBEXSBState.OK, BExSBMgr.CurrentState)
        End Using
    End Sub

    <Fact>
    Public Sub Save_RefusedForIsNewOnAnExistingNameAndForAnotherUsersLock()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "T1", cT1, cSource)
            Dim lFile = lSystem.TempFile("t1.htm")
            File.WriteAllText(lFile, cHead & "Other" & cTail)
            ' "NEW1" is unknown to the server, so the import is a new template.
            Dim lNew = WADBackendTemplateServices.ImportTemplateFromFile(lFile, "NEW1", WebTemplateFactory.DefInstance)
            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"), DialogAnswerer.Click("Yes"), DialogAnswerer.Click("OK"))
                ' Save-as onto the existing T1 without overwrite fails with an error, and the
                ' template stays new.
                Assert.False(WADBackendTemplateServices.SaveTemplateAs(lNew, New WADObjectSaveContext("T1", "Clash", "", "", False)))
                Assert.Equal(EnumBEXSBState.ERR, BExSBMgr.CurrentState)
                Assert.True(lNew.IsNew)

                ' Another user takes the edit lock on T1 before the test user opens it with mode "
                ' ".
                lSystem.LogOnAs("OTHER")
                Assert.NotNull(Load("T1", "E"))
                lSystem.LogOnAs("DEVELOPER")
                Dim lMine = Load("T1", " ")
                lMine.TxtLG = "Mine"
                ' Saving against the other user's lock fails; Pending of 0 shows all three queued
                ' answers were used.
                Assert.Equal(GlobalConst.PromptSaveTemplateResult.Failed, WADBackendUIServices.PromptSaveTemplateAlways(lMine))
                Assert.Equal(EnumBEXSBState.ERR, BExSBMgr.CurrentState)
                Assert.Equal(0, lAnswer.Pending)
            End Using
            ' Neither the clash nor the locked save changed T1's stored text or source.
            Assert.Equal({"Sales", "Hello"}, {lSystem.Stored("BTMP", "T1").GetAttribute("text"), P(StoredSource(lSystem, "T1"))})
        End Using
    End Sub

End Class
