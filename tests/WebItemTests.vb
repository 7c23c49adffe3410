Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.wad.WADConst
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.WADBackend

''' <summary>Reusable web items and template locks, against the server stand-in (README: system folder, locks).</summary>
Public Class WebItemTests
    Implements IDisposable

    ''' <summary>
    ''' Declares the bi prefix inside each generated source, so the CDATA text parses as XML on its
    ''' own.
    ''' </summary>
    Private Const Bisp As String = "xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"""
    ''' <summary>
    ''' Every tech name these tests may load, so Dispose can also remove items the factory loaded on
    ''' its own, for example through a template, which never pass through Load.
    ''' </summary>
    Private Shared ReadOnly sItemNames As String() = {"ITEM_A", "ITEM_B", "ITEM_R", "NOPE"}
    ''' <summary>
    ''' Items this test instance loaded itself. xUnit creates a fresh instance for each test and
    ''' disposes it afterwards, so the list covers one test only.
    ''' </summary>
    Private ReadOnly mOpened As New List(Of WebLibItem)

    ''' <summary>
    ''' The item carries exactly one WIDTH param. The first test reads that param back as the first
    ''' child of pNode.
    ''' </summary>
    Private Shared Function ItemSource(ByVal iName As String, Optional ByVal iType As String = "ANALYSIS_ITEM") As String
        Return "<bi:item " & Bisp & " name=""" & iName & """ type=""" & iType & """><bi:param name=""WIDTH"" value=""300""/></bi:item>"
    End Function

    ''' <summary>
    ''' Each name becomes a tag NAME_TAG whose webitem attribute refers to the reusable item of that
    ''' name. With no names the body stays empty.
    ''' </summary>
    Private Shared Function TemplateSource(ByVal ParamArray iItems() As String) As String
        Dim lTags As String = ""
        For Each lItem In iItems
            lTags &= "<bi:item name=""" & lItem & "_TAG"" webitem=""" & lItem & """/>"
        Next
        Return "<bi:bisp xmlns=""http://www.w3.org/1999/xhtml"" " & Bisp & "><html><body>" & lTags & "</body></html></bi:bisp>"
    End Function

    Private Shared Sub PutItem(ByVal iSystem As TestSystem, ByVal iName As String, Optional ByVal iType As String = "ANALYSIS_ITEM")
        ' The header text is "Header NAME" and the English head text is "Text NAME". Tests tell
        ' from these which one a call read or wrote: a loaded item shows the head text, while a
        ' refused save leaves the header text untouched.
        iSystem.Put("BITM", iName, "text=""Header " & iName & """", ItemSource(iName, iType), "<headtext langu=""EN"" txtlg=""Text " & iName & """/>")
    End Sub

    ''' <summary>
    ''' Only items actually returned are recorded. A refused or unknown load gives Nothing and
    ''' leaves nothing to remove.
    ''' </summary>
    Private Function Load(ByVal iName As String, ByVal iMode As String) As WebLibItem
        Dim lItem = WADBackendTemplateServices.LoadWebLibItem(iName, iMode)
        If lItem IsNot Nothing Then mOpened.Add(lItem)
        Return lItem
    End Function

    Private Shared Function LoadTemplate(ByVal iName As String, ByVal iMode As String) As IWebTemplate
        Return WADBackendTemplateServices.LoadTemplateBW(iName, iMode, WebTemplateFactory.DefInstance, "")
    End Function

    ''' <summary>No open item leaks into the next test.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Tracked items are removed first. The pass by name then catches any item still registered
        ' under a known tech name.
        For Each lItem In mOpened
            WebLibItemFactory.RemoveWebLibItem(lItem)
        Next
        For Each lName In sItemNames
            WebLibItemFactory.RemoveWebLibItem(WebLibItemFactory.FindWebLibItemByTechName(lName))
        Next
    End Sub

    <Fact>
    Public Sub LoadWebLibItem_AndOpenForModify_GiveTheItemWithTextAndLock_UnknownGivesNothing()
        ' The OK click answers the one message expected, the failed load of NOPE. Pending at the
        ' end proves it was consumed.
        Using lSystem As New TestSystem(), lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"))
            PutItem(lSystem, "ITEM_A")
            ' The lower-case name still yields TechName ITEM_A, so names are upper-cased on load.
            ' Mode S shows up in the lock table as a shared lock.
            Dim lShared = Load("item_a", "S")
            Assert.Equal("ITEM_A", lShared.TechName)
            Assert.Equal("Text ITEM_A", lShared.Text)
            Assert.Equal("WIDTH", CType(lShared.pNode.FirstChild, XmlElement).GetAttribute("name"))
            ' Or on Booleans: all three flags must be False.
            Assert.False(lShared.IsLocked Or lShared.IsNew Or lShared.IsModified)
            Assert.Equal({"BITM/ITEM_A/DEVELOPER/S"}, lSystem.Locks())
            Assert.Equal("Item was loaded", BExSBMgr.CurrentText)

            ' The returned item replaces the shared one in the factory, as the Same check shows.
            ' It is tracked by hand because it did not come through Load.
            Dim lLocked = WADBackendTemplateServices.OpenAndLockItemForModify(lShared)
            mOpened.Add(lLocked)
            Assert.True(lLocked.IsLocked)
            Assert.False(lLocked.IsNew Or lLocked.IsModified)
            Assert.Same(lLocked, WebLibItemFactory.FindWebLibItemByTechName("ITEM_A"))
            Assert.Contains("BITM/ITEM_A/DEVELOPER/E", lSystem.Locks())

            ' An unknown item gives Nothing, an ERR status and the error text, and shows the
            ' message answered by the OK click.
            Assert.Null(Load("NOPE", "E"))
            Assert.Equal(BExSBMsg.EnumBEXSBState.ERR, BExSBMgr.CurrentState)
            Assert.Equal("Item could not be loaded", BExSBMgr.CurrentText)
            Assert.Equal(0, lAnswer.Pending)
            Assert.Empty(lAnswer.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub LoadTemplateBW_LoadsTheReferencedItemsNotOpenYetWithASharedLock()
        Using lSystem As New TestSystem()
            PutItem(lSystem, "ITEM_A")
            PutItem(lSystem, "ITEM_B")
            lSystem.Put("BTMP", "T1", "text=""T1""", TemplateSource("ITEM_A", "ITEM_B"))
            ' ITEM_B is already open with an exclusive lock before the template loads, so the
            ' template must reuse it rather than load it again.
            Dim lOpenB = Load("ITEM_B", "E")

            Dim lTemplate = LoadTemplate("T1", "X")
            Assert.NotNull(lTemplate)
            Dim lItemA = WebLibItemFactory.FindWebLibItemByTechName("ITEM_A")
            Assert.False(lItemA.IsLocked)
            Assert.Same(lOpenB, WebLibItemFactory.FindWebLibItemByTechName("ITEM_B"))
            ' The lock order records the sequence of locking: B's exclusive lock first, then the
            ' template's X lock, then a shared lock for A. A was loaded only while the template
            ' opened.
            Assert.Equal({"BITM/ITEM_B/DEVELOPER/E", "BTMP/T1/DEVELOPER/X", "BITM/ITEM_A/DEVELOPER/S"}, lSystem.Locks())

            ' Closing A removes it from the factory. The merge then loads it again, because the
            ' template still refers to it, and takes the shared lock again.
            WADBackendTemplateServices.CloseWebLibItem(lItemA)
            Assert.Null(WebLibItemFactory.FindWebLibItemByTechName("ITEM_A"))
            WADBackendTemplateServices.MergeTemplateBackEndInformationLoadItemsNew(lTemplate)
            Assert.NotNull(WebLibItemFactory.FindWebLibItemByTechName("ITEM_A"))
            Assert.Contains("BITM/ITEM_A/DEVELOPER/S", lSystem.Locks())
        End Using
    End Sub

    <Fact>
    Public Sub SaveRenameAndPublish_StoreTheItem_AnUnchangedTextSavesNothing()
        Using lSystem As New TestSystem()
            ' The 5000-character script goes into the stored source only. The loaded node leaves
            ' it out, yet after the save the stored source still holds it next to the new caption.
            Dim lLarge = New String("s"c, 5000)
            lSystem.Put("BITM", "ITEM_A", "", ItemSource("ITEM_A").Replace("</bi:item>", "<bi:script>" & lLarge & "</bi:script></bi:item>"), "<headtext langu=""EN"" txtlg=""Text ITEM_A""/>")
            Dim lItem = Load("ITEM_A", "E")
            Assert.DoesNotContain(lLarge, lItem.pNode.OuterXml)
            lItem.pNode.SetAttribute("caption", "first")
            lItem.IsModified = True
            ' The save clears IsModified and keeps the exclusive lock. The stored text comes out
            ' as the head text "Text ITEM_A", even though the header text was stored empty.
            Assert.True(WADBackendTemplateServices.SaveWebLibItem(lItem, " "))
            Assert.False(lItem.IsModified)
            Assert.Equal("Item was saved.", BExSBMgr.CurrentText)
            Dim lStored = lSystem.Stored("BITM", "ITEM_A")
            Assert.Contains("caption=""first""", lStored("source").InnerText)
            Assert.Contains(lLarge, lStored("source").InnerText)
            ' The stored source carries no webitem attribute.
            Assert.DoesNotContain("webitem", lStored("source").InnerText)
            Assert.Equal("Text ITEM_A", lStored.GetAttribute("text"))
            Assert.Contains("BITM/ITEM_A/DEVELOPER/E", lSystem.Locks())

            lItem.pNode.SetAttribute("caption", "second")
            ' Renaming to the unchanged text returns False and stores nothing. The pending caption
            ' "second" is not saved, and the stored caption stays "first".
            Assert.False(WADBackendTemplateServices.RenameWebLibItem(lItem, "Text ITEM_A"))
            Assert.Contains("caption=""first""", lSystem.Stored("BITM", "ITEM_A")("source").InnerText)
            ' A new text is written both to the header and to the EN head text. The pending
            ' caption change is stored with it.
            Assert.True(WADBackendTemplateServices.RenameWebLibItem(lItem, "Renamed"))
            lStored = lSystem.Stored("BITM", "ITEM_A")
            Assert.Equal("Renamed", lStored.GetAttribute("text"))
            Assert.Equal("Renamed", CType(lStored.SelectSingleNode("headtext[@langu='EN']"), XmlElement).GetAttribute("txtlg"))
            Assert.Contains("caption=""second""", lStored("source").InnerText)

            ' Publishing adds one role reference row, TYPE/ID/ROLE/NODE.
            Assert.True(WADBackendTemplateServices.SaveWebLibItemRefInRole(lItem, "ROLE1", "NODE1"))
            Assert.Equal("Reusable Item 'ITEM_A' was published.", BExSBMgr.CurrentText)
            Assert.Equal({"BITM/ITEM_A/ROLE1/NODE1"}, lSystem.RoleRefs())

            ' With "X" as the fourth argument the save also leaves no lock on the server.
            Assert.True(WADBackendTemplateServices.SaveWebLibItem(lItem, "", "", "X"))
            Assert.Empty(lSystem.Locks())
        End Using
    End Sub

    <Fact>
    Public Sub SaveNewWebLibItem_SavesTheTagAsNewItemAndPointsTheTagAtIt_CancelChangesNothing()
        ' The answers are used in order: Cancel answers the first save dialog and OK the second.
        Using lSystem As New TestSystem(), lAnswer As New DialogAnswerer(DialogAnswerer.Click("Cancel"), DialogAnswerer.Click("OK"))
            Dim lDoc As New XmlDocument
            lDoc.LoadXml(ItemSource("TABLE_1"))
            Dim lTag = lDoc.DocumentElement

            ' A cancelled save gives Nothing and leaves the tag unchanged: no webitem attribute,
            ' and its WIDTH param still in place.
            Assert.Null(WADBackendTemplateServices.SaveNewWebLibItem(lTag))
            Assert.False(lTag.HasAttribute("webitem"))
            Assert.Equal(1, lTag.ChildNodes.Count)

            Dim lItem = WADBackendTemplateServices.SaveNewWebLibItem(lTag)
            mOpened.Add(lItem)
            ' The generated name has the form BITM_ plus the yyyyMMdd_HHmmss stamp.
            Assert.Matches("^BITM_\d{8}_\d{6}$", lItem.TechName)
            Assert.False(lItem.IsNew Or lItem.IsModified)
            Assert.Same(lItem, WebLibItemFactory.FindWebLibItemByTechName(lItem.TechName))
            Assert.Equal(lItem.TechName, lTag.GetAttribute("webitem"))
            ' After the save the tag keeps no children of its own; it only refers to the new item
            ' through webitem.
            Assert.Equal(0, lTag.ChildNodes.Count)
            Dim lStored = lSystem.Stored("BITM", lItem.TechName)
            ' Substring(4) drops the four letters BITM. The default text is therefore "Web Item "
            ' followed by the underscore and the stamp.
            Assert.Equal("Web Item " & lItem.TechName.Substring(4), lStored.GetAttribute("text"))
            Assert.Contains("name=""WIDTH""", lStored("source").InnerText)
            ' The new item stays open with a shared lock only.
            Assert.Equal({"BITM/" & lItem.TechName & "/DEVELOPER/S"}, lSystem.Locks())
            Assert.Equal("Reusable Item '" & lItem.TechName & "' was saved.", BExSBMgr.CurrentText)
            Assert.Equal(0, lAnswer.Pending)
            Assert.Empty(lAnswer.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub CreateNewWebLibItem_GivesTheNameAndTextEnteredInTheSaveDialog()
        ' The first dialog gets a lower-case name and a text, then OK. The name comes back
        ' upper-cased, as the next assertions show.
        Dim lFill As Action(Of System.Windows.Forms.Form) = Sub(ByVal iForm As System.Windows.Forms.Form)
                                           DialogAnswerer.Find(iForm, "txtTechName").Text = "my_item"
                                           DialogAnswerer.Find(iForm, "txtText").Text = "Mine"
                                           DialogAnswerer.FindButton(iForm, "OK").PerformClick()
                                       End Sub
        ' The second dialog is cancelled, so the second call gives Nothing.
        Using lSystem As New TestSystem(), lAnswer As New DialogAnswerer(lFill, DialogAnswerer.Click("Cancel"))
            Dim lContext = WADBackendUIServices.CreateNewWebLibItemXXXyz(True)
            Assert.Equal("MY_ITEM", lContext.TechName)
            Assert.Equal("Mine", lContext.Text)
            Assert.Null(WADBackendUIServices.CreateNewWebLibItemXXXyz(True))
            Assert.Empty(lAnswer.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteWebLibItem_AfterThePrompt_RemovesTheItemFromTheServer()
        ' The first delete prompt is answered No, giving False, and the second Yes, giving True.
        Using lSystem As New TestSystem(), lAnswer As New DialogAnswerer(DialogAnswerer.Click("No"), DialogAnswerer.Click("Yes"))
            PutItem(lSystem, "ITEM_A")
            Dim lItem = Load("ITEM_A", "E")
            Assert.False(WADBackendUIServices.PromptItemDelete(lItem.pNode))
            Assert.True(WADBackendUIServices.PromptItemDelete(lItem.pNode))
            ' Deleting removes the stored file and the exclusive lock taken by Load.
            Assert.True(WADBackendTemplateServices.DeleteWebLibItem(lItem))
            Assert.Null(lSystem.Stored("BITM", "ITEM_A"))
            Assert.Empty(lSystem.Locks())
            Assert.Equal("Item was deleted.", BExSBMgr.CurrentText)
            Assert.Empty(lAnswer.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub ReleaseAndClose_DropTheItemsLocks_RenderersStayInUse()
        Using lSystem As New TestSystem()
            PutItem(lSystem, "ITEM_A")
            PutItem(lSystem, "ITEM_R", "CHART_RENDERER")
            ' ITEM_A gets both an exclusive and a shared lock from two loads. The item from the
            ' second load is the one released below.
            Load("ITEM_A", "E")
            Dim lItem = Load("ITEM_A", "S")
            Dim lRenderer = Load("ITEM_R", "S")

            Assert.True(WADBackendTemplateServices.ReleaseItemFromUsage(lItem))
            Assert.True(WADBackendTemplateServices.ReleaseItemFromUsage(lRenderer))
            ' Releasing A drops only its shared lock, and the exclusive lock stays. The renderer's
            ' shared lock stays even after release.
            Assert.Equal({"BITM/ITEM_A/DEVELOPER/E", "BITM/ITEM_R/DEVELOPER/S"}, lSystem.Locks())
            ' DequeueItem with "X" drops the remaining exclusive lock.
            Assert.True(WADBackendTemplateServices.DequeueItem(lItem, "X"))
            Assert.Equal("Item was unlocked.", BExSBMgr.CurrentText)
            Assert.Equal({"BITM/ITEM_R/DEVELOPER/S"}, lSystem.Locks())

            Load("ITEM_A", "E")
            lItem = Load("ITEM_A", "S")
            ' ReleaseLocks drops both of A's locks at once, exclusive and shared.
            WADBackendTemplateServices.ReleaseLocks(lItem)
            Assert.Equal({"BITM/ITEM_R/DEVELOPER/S"}, lSystem.Locks())

            ' Closing the renderer is what finally drops its shared lock and removes it from the
            ' factory.
            WADBackendTemplateServices.CloseWebLibItem(lRenderer)
            Assert.Empty(lSystem.Locks())
            Assert.Null(WebLibItemFactory.FindWebLibItemByTechName("ITEM_R"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckReusableWebItemAuth_GivesTheUsersAuthorization_UnknownItemLeavesTheFlag()
        ' The system file grants DEVELOPER display but not change authorization.
        Using lSystem As New TestSystem(, "<system><auth user=""DEVELOPER"" change="""" display=""X""/></system>"),
              lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"))
            PutItem(lSystem, "ITEM_A")
            ' Each flag starts opposite to its expected result, so the assertions show every call
            ' sets its flag.
            Dim lChange = True, lDisplay = False, lBoth = True
            Assert.True(WADBackendServices.CheckReusableWebItemChangeAuth("ITEM_A", lChange))
            Assert.True(WADBackendServices.CheckReusableWebItemDisplayAuth("ITEM_A", lDisplay))
            ' Change and display together fail because change is missing.
            Assert.True(WADBackendServices.CheckReusableWebItemChangeAndDisplayAuth("ITEM_A", lBoth))
            Assert.False(lChange)
            Assert.True(lDisplay)
            Assert.False(lBoth)

            Dim lFlag = True
            ' An unknown item gives False and leaves the flag as it was. None of these checks
            ' takes a lock.
            Assert.False(WADBackendServices.CheckReusableWebItemChangeAuth("NOPE", lFlag))
            Assert.True(lFlag)
            Assert.Empty(lSystem.Locks())
        End Using
    End Sub

    <Fact>
    Public Sub DeleteTemplate_DeletesAKnownTemplate_NewGivesFalse_ARefusalLocksItAgain()
        Using lSystem As New TestSystem(), lAnswer As New DialogAnswerer(DialogAnswerer.Click("Yes"))
            PutItem(lSystem, "ITEM_A")
            lSystem.Put("BTMP", "T1", "text=""T1""", TemplateSource("ITEM_A"))
            lSystem.Put("BTMP", "T2", "text=""T2""", TemplateSource("ITEM_A"))

            ' A new template that exists only in memory, though named T1, cannot be deleted, and
            ' the stored T1 stays.
            Dim lNew = WebTemplateFactory.DefInstance.CreateNewTemplate(True, "T1", "New")
            Assert.False(WADBackendTemplateServices.DeleteTemplate(lNew))
            Assert.NotNull(lSystem.Stored("BTMP", "T1"))

            Dim lTemplate = LoadTemplate("T1", "X")
            Assert.True(WADBackendUIServices.PromptTemplateDelete(lTemplate))
            Assert.True(WADBackendTemplateServices.DeleteTemplate(lTemplate))
            Assert.Null(lSystem.Stored("BTMP", "T1"))
            Assert.Equal("Template was deleted.", BExSBMgr.CurrentText)
            ' Deleting drops the template's X lock. The referenced item's shared lock remains.
            Assert.Equal({"BITM/ITEM_A/DEVELOPER/S"}, lSystem.Locks())

            ' The server refuses (the object is gone): the template's lock and its items' locks are taken again.
            lTemplate = LoadTemplate("T2", "X")
            ' The item's shared lock is dropped first, so the lock table after the refused delete
            ' shows it was taken again.
            WADBackendTemplateServices.ReleaseItemFromUsage(WebLibItemFactory.FindWebLibItemByTechName("ITEM_A"))
            File.Delete(lSystem.TempFile("BTMP/T2.xml"))
            Assert.False(WADBackendTemplateServices.DeleteTemplate(lTemplate))
            Assert.Equal("Template could not be deleted", BExSBMgr.CurrentText)
            ' After the refusal both locks are back, the template's X lock before the item's
            ' shared lock.
            Assert.Equal({"BTMP/T2/DEVELOPER/X", "BITM/ITEM_A/DEVELOPER/S"}, lSystem.Locks())
            Assert.Empty(lAnswer.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub ReleaseLocksAndDequeueTemplate_DropTheTemplateLock_NothingForAnUnknownTemplate()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "T1", "text=""T1""", TemplateSource())
            Dim lTemplate = LoadTemplate("T1", "X")
            ' ReleaseLocks on a loaded template drops its X lock and reports it in the status bar.
            WADBackendTemplateServices.ReleaseLocks(lTemplate)
            Assert.Empty(lSystem.Locks())
            Assert.Equal("Locks were released.", BExSBMgr.CurrentText)

            lTemplate = LoadTemplate("T1", "X")
            BExSBMgr.SetStatusBar(BExSBMsg.EnumBEXSBState.OK, "before")
            ' For a template created only in memory, ReleaseLocks leaves the status text alone. It
            ' also keeps the loaded T1's lock.
            WADBackendTemplateServices.ReleaseLocks(WebTemplateFactory.DefInstance.CreateNewTemplate(True, "T1"))
            Assert.Equal("before", BExSBMgr.CurrentText)
            Assert.Equal({"BTMP/T1/DEVELOPER/X"}, lSystem.Locks())

            ' DequeueTemplate with "X" drops the template's lock.
            Assert.True(WADBackendTemplateServices.DequeueTemplate(lTemplate, "X"))
            Assert.Equal("Template was unlocked", BExSBMgr.CurrentText)
            Assert.Empty(lSystem.Locks())
        End Using
    End Sub

    <Fact>
    Public Sub AnotherUsersExclusiveLock_RefusesSaveAndDelete()
        Using lSystem As New TestSystem(), lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"), DialogAnswerer.Click("OK"))
            PutItem(lSystem, "ITEM_A")
            ' An empty mode loads the item without any lock. Only OTHER's exclusive lock is left
            ' in the table at the end.
            Dim lItem = Load("ITEM_A", "")
            lSystem.LogOnAs("OTHER")
            Load("ITEM_A", "E")
            lSystem.LogOnAs("DEVELOPER")

            ' DEVELOPER's exclusive lock is refused while OTHER holds one. The two OK clicks
            ' answer the messages that follow, and Pending confirms both were used.
            Assert.Null(Load("ITEM_A", "E"))
            lItem.Text = "Changed"
            ' The refused save leaves the stored header text as "Header ITEM_A".
            Assert.False(WADBackendTemplateServices.SaveWebLibItem(lItem, " "))
            Assert.Equal("Item could not be saved", BExSBMgr.CurrentText)
            Assert.False(WADBackendTemplateServices.DeleteWebLibItem(lItem))
            Assert.Equal("Item could not be deleted.", BExSBMgr.CurrentText)
            Dim lStored = lSystem.Stored("BITM", "ITEM_A")
            Assert.Equal("Header ITEM_A", lStored.GetAttribute("text"))
            Assert.Equal({"BITM/ITEM_A/OTHER/E"}, lSystem.Locks())
            Assert.Equal(0, lAnswer.Pending)
            Assert.Empty(lAnswer.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub SharedLocks_StandSideBySide_AndKeepExclusiveLocksOut()
        Using lSystem As New TestSystem(), lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"))
            PutItem(lSystem, "ITEM_A")
            Dim lMine = Load("ITEM_A", "S")
            lSystem.LogOnAs("OTHER")
            ' A second user's shared lock stands next to the first.
            Assert.NotNull(Load("ITEM_A", "S"))
            ' An exclusive lock is refused while shared locks are held, and its message takes the
            ' OK click.
            Assert.Null(Load("ITEM_A", "E"))
            lSystem.LogOnAs("DEVELOPER")
            Assert.True(WADBackendTemplateServices.ReleaseItemFromUsage(lMine))
            Assert.Equal(0, lAnswer.Pending)
        End Using
    End Sub
End Class
