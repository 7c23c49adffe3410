Imports System.Windows.Forms
Imports Microsoft.Win32
Imports com.sap.bi.et.wad.WADBackend
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.WADConst
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.common.BExXMLServices

''' <summary>Template includes, MIME files, validation, text alignment, launch URL, runtime format, authorization.</summary>
Public Class TemplateServerServicesTests

    ''' <summary>
    ''' Like Page in the 3.x tests, but body sits directly under the bi:bisp root, without an html
    ''' element.
    ''' </summary>
    Private Shared Function Bisp(ByVal iBody As String) As String
        Return "<bi:bisp xmlns=""http://www.w3.org/1999/xhtml"" xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp""><body>" & iBody & "</body></bi:bisp>"
    End Function

    Private Shared Function Item(ByVal iName As String) As String
        Return "<bi:item type=""TEXT_ITEM"" name=""" & iName & """/>"
    End Function

    ''' <summary>
    ''' An include item whose TEMPLATE param names the included template; the merge follows this
    ''' param to load the included template.
    ''' </summary>
    Private Shared Function Include(ByVal iName As String, ByVal iTemplate As String) As String
        Return "<bi:item type=""TEMPLATE_INCLUDE_ITEM"" name=""" & iName & """><bi:param name=""TEMPLATE"" value=""" & iTemplate & """/></bi:item>"
    End Function

    Private Shared Function Load(ByVal iName As String) As WebTemplate
        ' Loads with " " as the lock argument and casts the result to WebTemplate.
        Return CType(WADBackendTemplateServices.LoadTemplateBW(iName, " ", WebTemplateFactory.DefInstance, ""), WebTemplate)
    End Function

    ''' <summary>The name attributes of the nodes found, blank-separated.</summary>
    Private Shared Function Names(ByVal iDoc As XmlDocument, ByVal iXPath As String) As String
        Dim lNames As New List(Of String)
        ' Uses the shared namespace manager so that the bi: prefix in the XPath resolves; each
        ' node found must be an XmlElement.
        For Each lNode As XmlElement In iDoc.SelectNodes(iXPath, BINamespaceManager.xmlnsmgr)
            lNames.Add(lNode.GetAttribute("name"))
        Next
        Return String.Join(" ", lNames)
    End Function

    Private Shared Function StoredSource(ByVal iSystem As TestSystem, ByVal iName As String) As XmlDocument
        Dim lDoc As New XmlDocument
        ' Parses the stored BTMP source text, so tests can inspect what a save actually wrote to
        ' the server.
        lDoc.LoadXml(iSystem.Stored("BTMP", iName).SelectSingleNode("source").InnerText)
        Return lDoc
    End Function

    <Fact>
    Public Sub MergeTNTState_TakesTheOpenInclude_AndLoadMergesUnlessPattern()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "INC1", "", Bisp(Item("BUTTONS")))
            lSystem.Put("BTMP", "MAIN", "", Bisp(Include("HEADER", "INC1")))
            ' PAT includes INC1 in the same way as MAIN, but also contains a bi:pattern element.
            lSystem.Put("BTMP", "PAT", "", Bisp(Include("HEADER", "INC1") & "<bi:pattern/>"))
            ' Merged include content sits in a tnt_merge child of the include item, tagged with
            ' the included template's name.
            Const cMerged = "//bi:item[@name='HEADER']/bi:tnt_merge[@template='INC1']/bi:item"
            ' The setting is shared, so it is reset in Finally, and later loads in this test run
            ' without merging.
            PubSettings.AppSettings.MergeTNTonLoad = True
            Try
                Dim lMain = Load("MAIN")
                Assert.Equal("BUTTONS", Names(lMain.XML, cMerged))
                Assert.True(lMain.IncludeTemplateSources.ContainsKey("INC1"))
                ' A template containing bi:pattern gets no merged content even with merging
                ' switched on.
                Assert.Equal("", Names(Load("PAT").XML, cMerged))
            Finally
                PubSettings.AppSettings.MergeTNTonLoad = False
            End Try
            Dim lInclude = Load("INC1")
            ' INC1 is changed in memory only; the stored version still holds BUTTONS alone.
            lInclude.SetXMLFromStringDirect(Bisp(Item("BUTTONS") & Item("ADDED")))
            Dim lPlain = Load("MAIN")
            Assert.Equal("", Names(lPlain.XML, cMerged))
            ' The merge picks up the open, changed INC1, which is why ADDED appears although it
            ' was never stored.
            WADBackendTemplateServices.MergeTNTState(lPlain)
            Assert.Equal("BUTTONS ADDED", Names(lPlain.XML, cMerged))
        End Using
    End Sub

    ' Nested includes level by level, a cycle ends, the temp parameters go, a save stores the unmerged source.
    <Fact>
    Public Sub IncludeMerge_NestsLevels_EndsACycle_AndSaveCleansesIt()
        Using lSystem As New TestSystem()
            ' INC2 includes INC1 again, so the chain MAIN, INC1, INC2, INC1 forms a cycle.
            lSystem.Put("BTMP", "INC2", "", Bisp(Item("DEEP") & Include("BACK", "INC1")))
            lSystem.Put("BTMP", "INC1", "", Bisp(Item("BUTTONS") & Include("INNER", "INC2")))
            lSystem.Put("BTMP", "MAIN", "text=""Main""", Bisp(Include("HEADER", "INC1") & Item("OWN")))
            PubSettings.AppSettings.MergeTNTonLoad = True
            Try
                Dim lMain = Load("MAIN")
                Assert.Equal("BUTTONS INNER", Names(lMain.XML, "//bi:item[@name='HEADER']/bi:tnt_merge[@template='INC1']/bi:item"))
                Assert.Equal("DEEP BACK", Names(lMain.XML, "//bi:item[@name='INNER']/bi:tnt_merge[@template='INC2']/bi:item"))
                ' The include that leads back to INC1 gets no tnt_merge, and no param with a temp
                ' attribute is left after the merge.
                Assert.Equal(0, lMain.XML.SelectNodes("//bi:item[@name='BACK']/bi:tnt_merge | //bi:param[@temp]", BINamespaceManager.xmlnsmgr).Count)
                Dim lMerged = lMain.XML.OuterXml
                lMain.TxtLG = "Main changed"
                ' Saving with merged content must store only MAIN's own items, with the include's
                ' TEMPLATE param intact.
                Assert.True(WADBackendUIServices.DoSaveTemplateInt(lMain, False, Nothing))
                Dim lStored = StoredSource(lSystem, "MAIN")
                Assert.Equal("HEADER OWN", Names(lStored, "//bi:item"))
                Assert.Equal("INC1", CType(lStored.SelectSingleNode("//bi:item[@name='HEADER']/bi:param[@name='TEMPLATE']", BINamespaceManager.xmlnsmgr), XmlElement).GetAttribute("value"))
                ' Reloading with merging on rebuilds exactly the merged XML seen before the save.
                Assert.Equal(lMerged, Load("MAIN").XML.OuterXml)
            Finally
                PubSettings.AppSettings.MergeTNTonLoad = False
            End Try
        End Using
    End Sub

    ''' <summary>Loads a template whose body names MIME paths ($ = a folder of this test) on a system of the given
    ''' version holding the server files; returns the files written under the temp folder's MIME folder.</summary>
    Private Shared Function LoadWithMime(ByVal iVersion As String, ByVal iBody As String, ByVal ParamArray iServerFiles() As String) As String
        ' A fresh token per call keeps the server paths and the local download folder apart
        ' between calls; lTemp is removed in Finally.
        Dim lToken = "t5" & Guid.NewGuid().ToString("N")
        Dim lTemp = Path.Combine(Path.GetTempPath(), "bw", "MIME", "sap", "bw", lToken)
        Try
            Using lSystem As New TestSystem(iSystemXml:="<system version=""" & iVersion & """/>")
                For Each lFile In iServerFiles
                    ' $ is replaced in both the server paths and the body, so references and files
                    ' match. Each file's content is its own path pattern.
                    Dim lPath = Path.Combine(lSystem.Folder, "MIME", lFile.Replace("$", lToken))
                    Directory.CreateDirectory(Path.GetDirectoryName(lPath))
                    File.WriteAllText(lPath, lFile)
                Next
                lSystem.Put("BTMP", "MIMES", "", Bisp(iBody.Replace("$", lToken)))
                Assert.NotNull(Load("MIMES"))
            End Using
            ' A missing download folder means nothing was fetched, and the result is "".
            If Not Directory.Exists(lTemp) Then Return ""
            Dim lFound As New List(Of String)
            For Each lFile In Directory.GetFiles(lTemp, "*", SearchOption.AllDirectories)
                ' Relative paths with forward slashes, sorted ordinally, so the result string is
                ' stable across platforms.
                lFound.Add(lFile.Substring(lTemp.Length + 1).Replace("\", "/"))
            Next
            lFound.Sort(StringComparer.Ordinal)
            Return String.Join(" ", lFound)
        Finally
            If Directory.Exists(lTemp) Then Directory.Delete(lTemp, True)
        End Try
    End Function

    <Fact>
    Public Sub LoadTemplateBW_FetchesTheMimeFilesOnSP12()
        ' Six references: an img with bwmimerep, an img with http, a style url(), a url( without a
        ' closing bracket, a script src and a link href.
        Const cBody = "<img src=""bwmimerep:///sap/bw/$/img.gif""/><img src=""http://host/sap/bw/$/web.gif""/>" &
            "<div style=""background:url(bwmimerep:///sap/bw/$/style.gif)""/><div style=""background:url(bwmimerep:///sap/bw/$/broken.gif""/>" &
            "<script src=""bwmimerep:///sap/bw/$/code.js""/><link href=""bwmimerep:///sap/bw/$/look.css""/>"
        Dim lFiles = {"sap/bw/$/img.gif", "sap/bw/$/web.gif", "sap/bw/$/style.gif", "sap/bw/$/broken.gif", "sap/bw/$/code.js", "sap/bw/$/look.css"}
        ' At version 70012 only the four well-formed bwmimerep references are fetched; at 70011
        ' nothing is fetched.
        Assert.Equal("code.js img.gif look.css style.gif", LoadWithMime("70012", cBody, lFiles))
        Assert.Equal("", LoadWithMime("70011", cBody, lFiles))
    End Sub

    ' JustifyPath and JustifyPathStyle
    <Fact>
    Public Sub MimeDownload_FollowsThePathRules()
        ' Cases: a path with an extra mime segment, a backslash path, a path without a scheme, a
        ' path outside sap/bw, two url() entries in one style, one of them upper-case, and a style
        ' mixing bwmimerep and http.
        Const cBody = "<img src=""bwmimerep:///sap/bw/mime/$/a.gif""/><img src=""bwmimerep:///sap/bw/$\sub\b.gif""/>" &
            "<img src=""/sap/bw/$/c.gif""/><img src=""bwmimerep:///sap/other/$/d.gif""/>" &
            "<div style=""a:URL(bwmimerep:///sap/bw/mime/$/e.gif); b:url(bwmimerep:///sap/bw/$/f.gif)""/>" &
            "<div style=""a:url(bwmimerep:///sap/bw/$/g.gif); b:url(http://host/h.gif)""/>"
        Dim lFiles = {"sap/bw/$/a.gif", "sap/bw/$/sub/b.gif", "sap/bw/$/c.gif", "sap/other/$/d.gif", "sap/bw/$/e.gif", "sap/bw/$/f.gif", "sap/bw/$/g.gif"}
        ' a.gif is found at the server path without the mime segment, and b.gif keeps its sub
        ' folder. c, d, g and h are not fetched.
        Assert.Equal("a.gif e.gif f.gif sub/b.gif", LoadWithMime("70015", cBody, lFiles))
    End Sub

    <Fact>
    Public Sub ValidateTemplateOnServer_StoresTheServerAndPlanningMessages()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "PF", "", Bisp("<bi:command type=""EXECUTE_PLANNING_FUNCTION""/><bi:command type=""EXECUTE_PLANNING_FUNCTION""/>"))
            Dim lTemplate = Load("PF")
            ' Validation errors are cleared first, so the result below can only have been set by
            ' this call: an empty messages element.
            lTemplate.SetValidationErrors(Nothing)
            Assert.True(WADBackendTemplateServices.ValidateTemplateOnServer(lTemplate))
            Assert.Equal("<messages />", lTemplate.ValidationErrors.OuterXml)
            ' A Nothing template gives False without a server call.
            Assert.False(WADBackendTemplateServices.ValidateTemplateOnServer(Nothing))
        End Using
    End Sub

    ' A failed server call
    <Fact>
    Public Sub ValidateTemplateOnServer_FailedCallGivesTheAbortMessage()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "GONE", "", Bisp(Item("TEXT")))
            Dim lTemplate = Load("GONE")
            ' Deleting the stored template after loading makes the server validation call fail.
            File.Delete(Path.Combine(lSystem.Folder, "BTMP", "GONE.xml"))
            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"))
                ' The failed call still returns True after one OK dialog, and it stores a single
                ' message of type A with two params.
                Assert.True(WADBackendTemplateServices.ValidateTemplateOnServer(lTemplate))
                Assert.Equal(0, lAnswer.Pending)
            End Using
            Dim lMessage = CType(lTemplate.ValidationErrors.SelectSingleNode("/messages/message"), XmlElement)
            Assert.Equal("A RSWADPREXEC 002", lMessage.GetAttribute("type") & " " & lMessage.GetAttribute("class") & " " & lMessage.GetAttribute("number"))
            Assert.Equal("RSWAD_WEBPUB_CALL_SERVICE:V", lMessage.SelectSingleNode("param").InnerText)
            Assert.Equal("4", lMessage.SelectNodes("param")(1).InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub AlignTextsofTemplateOnServer_ReplacesTheXml_UnlessSwitchedOff()
        Dim lXml = "<?xml version=""1.0"" encoding=""UTF-8""?>" & Bisp(Item("TEXT"))
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "ALIGN", "", Bisp(Item("TEXT")))
            Dim lTemplate = Load("ALIGN")
            ' The server alignment replaces the XML, so the XML declaration no longer comes first,
            ' while the items are kept.
            lTemplate.SetXMLFromStringDirect(lXml)
            Assert.True(WADBackendTemplateServices.AlignTextsofTemplateOnServer(lTemplate))
            Assert.IsNotType(Of XmlDeclaration)(lTemplate.XML.FirstChild)
            Assert.Equal("TEXT", Names(lTemplate.XML, "//bi:item"))
            ' A DISABLE_ALIGNTEXT value under the current user's Software\WAD key switches
            ' alignment off: the result is False and the XML keeps its declaration. Finally
            ' restores the previous value or deletes it.
            Using lKey = Registry.CurrentUser.CreateSubKey("Software\WAD")
                Dim lBefore = lKey.GetValue("DISABLE_ALIGNTEXT")
                lKey.SetValue("DISABLE_ALIGNTEXT", 1)
                Try
                    lTemplate.SetXMLFromStringDirect(lXml)
                    Assert.False(WADBackendTemplateServices.AlignTextsofTemplateOnServer(lTemplate))
                    Assert.IsType(Of XmlDeclaration)(lTemplate.XML.FirstChild)
                Finally
                    If lBefore Is Nothing Then lKey.DeleteValue("DISABLE_ALIGNTEXT") Else lKey.SetValue("DISABLE_ALIGNTEXT", lBefore)
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DeployTemplate_GivesTheLaunchUrl_OrNothingForAnUnknownTemplate()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "T1", "", Bisp(Item("TEXT")))
            ' A known template gives its launch URL, with the OK state and the URL in the status
            ' text.
            Assert.Equal("http://127.0.0.1:8000/bi/run?TEMPLATE=T1", WADBackendTemplateServices.DeployTemplate("T1"))
            Assert.Equal(BExSBMsg.EnumBEXSBState.OK, BExSBMgr.CurrentState)
            Assert.Contains("TEMPLATE=T1", BExSBMgr.CurrentText)
            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"))
                ' An unknown template raises one dialog, gives Nothing and leaves the ERR state.
                Assert.Null(WADBackendTemplateServices.DeployTemplate("NONE"))
            End Using
            Assert.Equal(BExSBMsg.EnumBEXSBState.ERR, BExSBMgr.CurrentState)
        End Using
    End Sub

    <Fact>
    Public Sub CopyURL_PutsTheUrlOnTheClipboardAfterTheSavePrompt()
        Using lSystem As New TestSystem()
            lSystem.Put("BTMP", "T1", "text=""One""", Bisp(Item("TEXT")))
            Dim lTemplate = Load("T1")
            ' Changing the text makes the template modified, so CopyURL first asks whether to save
            ' it.
            lTemplate.TxtLG = "One changed"
            Clipboard.SetText("before")
            ' Answering Yes saves the template, so the stored text changes, and then the URL of
            ' the stored template goes to the clipboard.
            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("Yes"))
                WADBackendTemplateServices.CopyURL(lTemplate, Nothing)
                Assert.Empty(lAnswer.Unexpected)
                Assert.Equal(0, lAnswer.Pending)
            End Using
            Assert.Equal("One changed", lSystem.Stored("BTMP", "T1").GetAttribute("text"))
            Assert.Equal("http://127.0.0.1:8000/bi/run?TEMPLATE=T1", Clipboard.GetText())

            Dim lNew = CType(WebTemplateFactory.DefInstance.CreateNewTemplate(True, "", "New"), WebTemplate)
            lNew.SetXMLFromStringDirect(Bisp(Item("TEXT")))
            Clipboard.SetText("before")
            ' For a new template, No at the save prompt leads to a second dialog whose text begins
            ' Copy URL into Clipboard:, and the clipboard stays unchanged.
            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("No"), DialogAnswerer.Click("OK"))
                WADBackendTemplateServices.CopyURL(lNew, Nothing)
                Assert.Equal(0, lAnswer.Pending)
                Assert.StartsWith("Copy URL into Clipboard:", lAnswer.Texts(1))
            End Using
            Assert.Equal("before", Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub RTFMConvertSource_AndBackendAction_GiveTheAnswerAndStatus()
        Using lSystem As New TestSystem()
            ' Non-empty source comes back unchanged with the display status, while empty source
            ' gives "" and the failure status.
            Assert.Equal("<source/>", WADBackendTemplateServices.RTFMConvertSource("T1", "<source/>"))
            Assert.Equal("Runtime Format is displayed in separte window.", BExSBMgr.CurrentText)
            Assert.Equal("", WADBackendTemplateServices.RTFMConvertSource("T1", ""))
            Assert.Equal("Runtime Format Preview Failed", BExSBMgr.CurrentText)
            For Each lAction In {WADBackendTemplateServices.TEMPLATE_SERVICES_ACTION.cACTION_START_MODELER, WADBackendTemplateServices.TEMPLATE_SERVICES_ACTION.cACTION_START_WIZARD}
                ' The status is reset to ERR first, so the OK state afterwards proves that each
                ' action set it.
                BExSBMgr.SetStatusBar(BExSBMsg.EnumBEXSBState.ERR, "")
                Assert.True(WADBackendTemplateServices.BackendAction(lAction))
                Assert.Equal(BExSBMsg.EnumBEXSBState.OK, BExSBMgr.CurrentState)
                Assert.Equal("Planning tool started in external browser window", BExSBMgr.CurrentText)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CheckTemplateChangeAuth_GivesTheUsersFlags_AndKeepsThemForAnUnknownTemplate()
        ' User VIEWER has an empty change flag and display X.
        Using lSystem As New TestSystem("VIEWER", "<system><auth user=""VIEWER"" change="""" display=""X""/></system>")
            lSystem.Put("BTMP", "T1", "", Bisp(Item("TEXT")))
            ' The flags start opposite to the expected result, so the call must overwrite both.
            Dim lChange = True, lDisplay = False
            Assert.True(WADBackendTemplateServices.CheckTemplateChangeAuth("T1", lChange, lDisplay))
            Assert.Equal({False, True}, {lChange, lDisplay})
            lChange = True
            lDisplay = False
            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"))
                ' An unknown template gives False after one dialog and leaves both flags as they
                ' were.
                Assert.False(WADBackendTemplateServices.CheckTemplateChangeAuth("NONE", lChange, lDisplay))
            End Using
            Assert.Equal({True, False}, {lChange, lDisplay})
        End Using
    End Sub

End Class
