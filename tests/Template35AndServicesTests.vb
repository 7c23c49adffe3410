Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RSOBJS_RFC_INTERFACE
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.WADConst
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.WADBackend

''' <summary>3.x templates, metadata look-ups, documentation and help, stylesheets, F4 parameters, small helpers.</summary>
Public Class Template35AndServicesTests

    ''' <summary>
    ''' Namespace URI for the bi: prefix, used both when Page builds markup and when the
    ''' data_provider elements are looked up again in the F4 test; the lookup finds nothing unless
    ''' the two match exactly.
    ''' </summary>
    Private Const cBisp As String = "http://xml.sap.com/2005/01/bi/wad/bisp"

    ''' <summary>
    ''' Wraps a body fragment in a bi:bisp root that declares the XHTML default namespace and the bi
    ''' prefix, so bi: elements inside iBody resolve to cBisp once parsed.
    ''' </summary>
    Private Shared Function Page(ByVal iBody As String) As String
        Return "<bi:bisp xmlns=""http://www.w3.org/1999/xhtml"" xmlns:bi=""" & cBisp & """><html><body>" & iBody & "</body></html></bi:bisp>"
    End Function

    ''' <summary>
    ''' Builds one data_provider element carrying a single param; an empty iName gives name="",
    ''' which the data-provider rules test uses to provoke the missing-name finding.
    ''' </summary>
    Private Shared Function DP(ByVal iName As String, ByVal iParam As String, ByVal iValue As String) As String
        Return "<bi:data_provider name=""" & iName & """><bi:param name=""" & iParam & """ value=""" & iValue & """/></bi:data_provider>"
    End Function

    ''' <summary>
    ''' Collects ErrorDetails in collection order, so assertions can compare with an ordered array;
    ''' any entry that is not a ParseErrorMsg makes the For Each cast throw.
    ''' </summary>
    Private Shared Function Details(ByVal iErrors As Collection) As List(Of String)
        Dim lDetails As New List(Of String)
        For Each lError As ParseErrorMsg In iErrors
            lDetails.Add(lError.ErrorDetails)
        Next
        Return lDetails
    End Function

    ''' <summary>
    ''' Lists TechnicalName for each data provider in template order; the merge tests show that an
    ''' entry can stay empty when the merge does not fill it.
    ''' </summary>
    Private Shared Function TechNames(ByVal iTemplate As IWebTemplate) As List(Of String)
        Dim lNames As New List(Of String)
        For Each lDP As IWebDataProvider In iTemplate.DataProvider
            lNames.Add(lDP.TechnicalName)
        Next
        Return lNames
    End Function

    <Fact>
    Public Sub LoadTemplate35BW_GivesTheStoredTemplateAndNothingForAnUnknownName()
        Using lSystem As New TestSystem()
            ' Stores a 3.x template of type HT with a text attribute and a source, which the load
            ' reads back as TxtLG and ValidDocumentText.
            lSystem.Put("HT", "OLD_SALES", "text=""Old sales""", "<html><body>3.x</body></html>")
            ' The second argument is empty here; the lock test passes E in this position and the
            ' template then holds a lock.
            Dim lTemplate = WADBackendTemplate35Services.LoadTemplate35BW("OLD_SALES", "", WebTemplateFactory.DefInstance, "")
            Assert.Equal("OLD_SALES", lTemplate.TechName)
            Assert.Equal("Old sales", lTemplate.TxtLG)
            Assert.Equal("<html><body>3.x</body></html>", lTemplate.ValidDocumentText)
            ' A freshly loaded stored template counts as known to the server, unchanged and not
            ' new.
            Assert.True(lTemplate.BEknown)
            Assert.False(lTemplate.IsModified)
            Assert.False(lTemplate.IsNew)
            Assert.Equal("Template was loaded.", BExSBMgr.CurrentText)
            ' With the two extra True arguments, the same stored template comes back flagged as
            ' new.
            Assert.True(WADBackendTemplate35Services.LoadTemplate35BW("OLD_SALES", "", WebTemplateFactory.DefInstance, "", True, True).IsNew)

            ' An unknown name gives Nothing and leaves the status bar in the error state with the
            ' failure text, instead of the success text set above.
            Assert.Null(WADBackendTemplate35Services.LoadTemplate35BW("NO_SUCH", "", WebTemplateFactory.DefInstance, ""))
            Assert.Equal(BExSBMsg.EnumBEXSBState.bexsbsError, BExSBMgr.CurrentState)
            Assert.Equal("Template could not be loaded", BExSBMgr.CurrentText)
        End Using
    End Sub

    <Fact>
    Public Sub MergeLoadItems_ReportsWhatTheServerLacksAndIsTrueWhenNothingIsMissing()
        Using lSystem As New TestSystem(), lAnswer As New DialogAnswerer()
            ' Web library item ITEM_A is stored as BITM; TABLE_1 in the template refers to it
            ' through its webitem attribute.
            lSystem.Put("BITM", "ITEM_A", "text=""Item A""", "<bi:item xmlns:bi=""" & cBisp & """ name=""ITEM_A"" type=""ANALYSIS_ITEM""/>")
            lSystem.Put("QU", "Q1", "infoprovider=""IC1""")
            ' DP_1 names a stored query, while DP_2 names a view id for which no VWQV object
            ' exists.
            lSystem.Put("BTMP", "MERGE", "text=""Merge""", Page("<bi:item name=""TABLE_1"" webitem=""ITEM_A""/>" & DP("DP_1", "QUERY", "Q1") & DP("DP_2", "QUERYVIEWID", "VIEW_GONE")))
            Dim lTemplate = WADBackendTemplateServices.LoadTemplateBW("MERGE", "", WebTemplateFactory.DefInstance, "", False)
            Try
                Dim lErrors As New Collection
                ' One finding makes the result False. The existing query fills DP_1's technical
                ' name with Q1, and DP_2's stays empty.
                Assert.False(WADBackendTemplate35Services.MergeTemplateBackEndInformationLoadItems(lTemplate, lErrors))
                Assert.Equal({"Query/View 'VIEW_GONE' does not exist."}, Details(lErrors))
                Assert.Equal({"Q1", ""}, TechNames(lTemplate))

                lErrors = New Collection
                ' A second merge of the same template, with a fresh collection, reports nothing
                ' and returns True, so the missing view is not reported again.
                Assert.True(WADBackendTemplate35Services.MergeTemplateBackEndInformationLoadItems(lTemplate, lErrors))
                Assert.Equal(0, lErrors.Count)

                ' Deleting the stored item file makes the next merge report ITEM_A as missing or
                ' of an invalid class. lErrors is still empty from the previous call, so this is
                ' its only entry.
                File.Delete(Path.Combine(lSystem.Folder, "BITM", "ITEM_A.xml"))
                Assert.False(WADBackendTemplate35Services.MergeTemplateBackEndInformationLoadItems(lTemplate, lErrors))
                Assert.Equal({"Item 'ITEM_A' does not exist or has invalid class. Tag is removed ..., when accepting changes"}, Details(lErrors))
                Assert.Empty(lAnswer.Unexpected)
            Finally
                ' Closes the web library item that the merge loaded, so it does not stay
                ' registered in the factory after the test.
                WADBackendTemplateServices.CloseWebLibItem(WebLibItemFactory.FindWebLibItemByTechName("ITEM_A"))
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub MergeLoadItems_DataProviderRules()
        Using lSystem As New TestSystem()
            lSystem.Put("QU", "Q1")
            ' Four providers: one with no name but an unknown query, one with external data and no
            ' value, a cube provider with an empty cube name, and a valid query provider.
            lSystem.Put("BTMP", "RULES", "", Page(DP("", "QUERY", "Q_GONE") & DP("DP_EXT", "EXTERNAL_DATA", "") & DP("DP_CUBE", "INFOCUBE", "") & DP("DP_Q", "QUERY", "Q1")))
            Dim lTemplate = WADBackendTemplateServices.LoadTemplateBW("RULES", "", WebTemplateFactory.DefInstance, "", False)
            Dim lErrors As New Collection
            Assert.False(WADBackendTemplate35Services.MergeTemplateBackEndInformationLoadItems(lTemplate, lErrors))
            ' Only the missing name and the missing cube name are reported. The external-data
            ' provider passes, and Q_GONE is kept as the technical name although no such query is
            ' stored.
            Assert.Equal({"Data provider name is missing.", "Infocube name is missing."}, Details(lErrors))
            Assert.Equal({"Q_GONE", "", "", "Q1"}, TechNames(lTemplate))
            ' Without a collection every finding is a message box, and the result is True.
            Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"), DialogAnswerer.Click("OK"))
                Assert.True(WADBackendTemplate35Services.MergeTemplateBackEndInformationLoadItems(lTemplate, Nothing))
                Assert.Equal(0, lAnswer.Pending)
                Assert.Empty(lAnswer.Unexpected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UploadTemplate35_StoresTheFileUnderTheNameAndText()
        Using lSystem As New TestSystem()
            Dim lFile = lSystem.TempFile("old.htm")
            File.WriteAllText(lFile, "<html><body>uploaded</body></html>")
            ' The last argument is False; the second upload below shows that in this case an
            ' existing template is not replaced.
            Assert.True(WADBackendTemplate35Services.UploadTemplate35(lFile, New WADObjectSaveContext("UP35", "Uploaded", "", "", False)))
            ' The save context's text becomes the stored text attribute, and the file content
            ' becomes the InnerText of the source child.
            Assert.Equal("Uploaded", lSystem.Stored("HT", "UP35").GetAttribute("text"))
            Assert.Equal("<html><body>uploaded</body></html>", lSystem.Stored("HT", "UP35").SelectSingleNode("source").InnerText)
            Assert.Equal("Template was uploaded as file to server.", BExSBMgr.CurrentText)
            ' Not overwriting an existing template fails.
            Assert.False(WADBackendTemplate35Services.UploadTemplate35(lFile, New WADObjectSaveContext("UP35", "Again", "", "", False)))
            Assert.Equal("Template could not be uploaded as file to server", BExSBMgr.CurrentText)
            ' The failed upload leaves the first stored text in place.
            Assert.Equal("Uploaded", lSystem.Stored("HT", "UP35").GetAttribute("text"))
        End Using
    End Sub

    <Fact>
    Public Sub TemplateIsLocked_SeesAnotherUsersLock_AndReleaseLocksFreesALoadedTemplate()
        Using lSystem As New TestSystem()
            lSystem.Put("HT", "LOCK35", "text=""Locked""", "<html/>")
            ' Before any load, nobody holds an E lock on the template.
            Assert.False(WADBackendTemplate35Services.TemplateIsLocked("LOCK35", "E"))

            ' Loading with E as the second argument takes an E lock for the logged-on user.
            Dim lTemplate = WADBackendTemplate35Services.LoadTemplate35BW("LOCK35", "E", WebTemplateFactory.DefInstance, "")
            ' The holder's own test takes and gives back one more E lock: its lock stays.
            Assert.False(WADBackendTemplate35Services.TemplateIsLocked("LOCK35", "E"))
            ' A template the server does not know releases nothing.
            WADBackendTemplate35Services.ReleaseLocks(WebTemplate35.CreateNewTemplate(True, "LOCK35", ""), "E")
            lSystem.LogOnAs("OTHER")
            Assert.True(WADBackendTemplate35Services.TemplateIsLocked("LOCK35", "E"))

            lSystem.LogOnAs("DEVELOPER")
            ' Released by its holder, the lock is gone, so OTHER sees no lock any more.
            WADBackendTemplate35Services.ReleaseLocks(lTemplate, "E")
            Assert.Equal("Locks were released.", BExSBMgr.CurrentText)
            lSystem.LogOnAs("OTHER")
            Assert.False(WADBackendTemplate35Services.TemplateIsLocked("LOCK35", "E"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckWhetherIsCharacteristicOrStructure_AsksTheQueryOnSP15()
        Using lSystem As New TestSystem(), lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"))
            ' The fifth Put argument supplies the query's metadata, listing 0CUSTOMER as a
            ' characteristic and KEYFIGURES as a structure.
            lSystem.Put("QU", "Q1", "", Nothing, "<characteristic>0CUSTOMER</characteristic><structure>KEYFIGURES</structure>")
            Assert.Equal("CHARACTERISTIC", WADBackendServices.CheckWhetherIsCharacteristicOrStructure("Q1", "0CUSTOMER"))
            Assert.Equal("STRUCTURE", WADBackendServices.CheckWhetherIsCharacteristicOrStructure("Q1", "KEYFIGURES"))
            ' A name in neither list gives Nothing rather than either keyword.
            Assert.Null(WADBackendServices.CheckWhetherIsCharacteristicOrStructure("Q1", "0MATERIAL"))
            Assert.Equal(0, lAnswer.Pending)
            Assert.Empty(lAnswer.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub CheckWhetherIsCharacteristicOrStructure_ServerVersionAndUnicode()
        ' The query lists KEYFIGURES only as a structure, so any other answer comes from the
        ' system settings rather than the query.
        Const cQuery As String = "<structure>KEYFIGURES</structure>"
        ' On a system declaring version 70014, the look-up answers CHARACTERISTIC even for the
        ' listed structure.
        Using lSystem As New TestSystem(iSystemXml:="<system version=""70014""/>")
            lSystem.Put("QU", "Q1", "", Nothing, cQuery)
            Assert.Equal("CHARACTERISTIC", WADBackendServices.CheckWhetherIsCharacteristicOrStructure("Q1", "KEYFIGURES"))
        End Using
        ' A non-Unicode system with no version attribute answers STRUCTURE, as the query lists.
        Using lSystem As New TestSystem(iSystemXml:="<system unicode=""false""/>")
            lSystem.Put("QU", "Q1", "", Nothing, cQuery)
            Assert.Equal("STRUCTURE", WADBackendServices.CheckWhetherIsCharacteristicOrStructure("Q1", "KEYFIGURES"))
        End Using
    End Sub

    <Fact>
    Public Sub MetadataLookUps_AnswerThroughTheOutputs()
        Using lSystem As New TestSystem()
            ' Query attributes that the look-ups below hand back: text, infoprovider, deftp and
            ' uid.
            lSystem.Put("QU", "Q1", "text=""Sales"" infoprovider=""IC1"" deftp=""REP"" uid=""U1""")
            ' A view pointing at Q1, with one extra stored property.
            lSystem.Put("VWQV", "V1", "text=""Sales view"" query=""Q1""", Nothing, "<property name=""OWNER"" value=""ANNA""/>")
            Assert.Equal("Q1", WADBackendServices.GetQueryFromView("V1"))

            Dim lProps As New RSOBJS_T_NODE_PROPERTIES
            ' The property table gets a QUERY row taken from the view's query attribute, as well
            ' as the stored property.
            Assert.True(WADBackendServices.GetViewProperties("V1", lProps))
            Assert.Contains(lProps, Function(ByVal iProperty As RSOBJS_S_NODE_PROPERTY) iProperty.PROPERTY = "QUERY" AndAlso iProperty.VALUE = "Q1")
            Assert.Contains(lProps, Function(ByVal iProperty As RSOBJS_S_NODE_PROPERTY) iProperty.PROPERTY = "OWNER" AndAlso iProperty.VALUE = "ANNA")
            ' The outputs start as Nothing and -1, so the assertions prove that the call writes
            ' them.
            Dim lNodes As RSOBJS_T_NODES_RFC = Nothing, lMessages As BICS_PROV_T_MESSAGE = Nothing, lSubrc As Integer = -1
            ' A search for object type QU returns Q1 as the first node, with its text, and its
            ' infoprovider in ATTRIBUTE_KEY; lSubrc becomes 0.
            Assert.True(WADBackendServices.GetOpenSaveProperties(New RSOBJS_S_INPUT_PARAMS With {.OBJ_TYPE = "QU"}, New RSOBJS_S_SEARCH_PARAMS, New RSOBJS_T_SEARCH_ATTR, lNodes, Nothing, lMessages, lSubrc))
            Assert.Equal(0, lSubrc)
            Assert.Equal("Q1|Sales|IC1", lNodes(0).OBJ_NAME & "|" & lNodes(0).TXTLG & "|" & lNodes(0).ATTRIBUTE_KEY)

            Dim lId = "", lUId = "", lDefTp = "", lCube = "", lText = "", lNotFound As Boolean
            ' The outputs are filled by reference; for Q1 they come back in order as id, uid,
            ' not-found False, deftp, cube, text and subrc 0.
            WADBackendServices.CheckQueryProperties("Q1", "", True, True, True, lId, lUId, lNotFound, lDefTp, lCube, lText, lSubrc)
            Assert.Equal("Q1|U1|False|REP|IC1|Sales|0", String.Join("|", lId, lUId, lNotFound, lDefTp, lCube, lText, lSubrc))
            ' For an unknown query only lNotFound is checked; it becomes True.
            WADBackendServices.CheckQueryProperties("NO_Q", "", True, True, True, lId, lUId, lNotFound, lDefTp, lCube, lText, lSubrc)
            Assert.True(lNotFound)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutAConnection_ValidationAndDocumentationDoNothing()
        Using lSystem As New TestSystem()
            Dim lTemplate = CType(WebTemplateFactory.DefInstance.CreateNewTemplate(True, "T1"), WebTemplate)
            ' Keeps the current launch reference, so Assert.Same below proves that no new launch
            ' was recorded.
            Dim lLaunched = RZX0.LastLaunch
            ' With the connection gone, validation fails, documentation reports itself disabled,
            ' and the documentation launch records nothing.
            TestSystem.Disconnect()
            Assert.False(WADBackendTemplateServices.ValidateTemplateOnServer(lTemplate))
            Assert.False(WADBackendServices.DocumentationEnabled)
            WADBackendServices.LaunchDisplayDocumentation("WTMP", "SALES")
            Assert.Same(lLaunched, RZX0.LastLaunch)
        End Using
    End Sub

    ''' <summary>
    ''' Formats the first row of the last recorded launch as TLOGO|OBJECT_NAME|READ_ONLY, giving a
    ''' single string to compare.
    ''' </summary>
    Private Shared Function LastLaunch() As String
        Dim lRow = RZX0.LastLaunch(0)
        Return lRow.TLOGO & "|" & lRow.OBJECT_NAME & "|" & lRow.READ_ONLY
    End Function

    <Fact>
    Public Sub LaunchBIDocuAndDocumentation_ReachBrowserAndServer()
        ' The system id and language given here are what the help patterns substitute.
        Using lSystem As New TestSystem(iSystemXml:="<system id=""QAS"" language=""DE""/>")
            Try
                ' %SYS%, %LANG% and %TAGNAME% are replaced by system id, language and tag, so
                ' TABLE yields the pattern with QAS, DE and TABLE filled in.
                PubSettings.AppSettings.HTMLHelpPattern = "http://help/%SYS%/%LANG%/%TAGNAME%.htm"
                ' MDITEM and PARAM help use this prefix with %LANG% replaced, followed by
                ' item\BI__ or parameter\BI__, the name and .htm.
                PubSettings.AppSettings.MDHelpPrefix = "/help/%LANG%/"
                Assert.True(WADBackendServices.LaunchBIDocu("TABLE", WADBackendServices.EnumHelpServiceType.HTML))
                Assert.Equal("http://help/QAS/DE/TABLE.htm", BExURLServices.LastLaunchedUrl)
                Assert.True(WADBackendServices.LaunchBIDocu("CHART", WADBackendServices.EnumHelpServiceType.MDITEM))
                Assert.Equal("/help/DE/item\BI__CHART.htm", BExURLServices.LastLaunchedUrl)
                Assert.True(WADBackendServices.LaunchBIDocu("WIDTH", WADBackendServices.EnumHelpServiceType.PARAM))
                Assert.Equal("/help/DE/parameter\BI__WIDTH.htm", BExURLServices.LastLaunchedUrl)
                ' An empty HTML pattern makes the HTML look-up return False without launching, so
                ' the last URL is still the PARAM one.
                PubSettings.AppSettings.HTMLHelpPattern = ""
                Assert.False(WADBackendServices.LaunchBIDocu("TABLE", WADBackendServices.EnumHelpServiceType.HTML))
                Assert.Equal("/help/DE/parameter\BI__WIDTH.htm", BExURLServices.LastLaunchedUrl)

                Assert.True(WADBackendServices.DocumentationEnabled)
                ' The True argument gives READ_ONLY X, the UI call below gives a blank, and
                ' DisplayHelp records !HLP with an empty flag.
                WADBackendServices.LaunchDisplayDocumentation("WTMP", "SALES", True)
                Assert.Equal("WTMP|SALES|X", LastLaunch())
                Dim lUI As New WADBackendUIServices
                lUI.DisplayDocumentation("WTMP", "COSTS")
                Assert.Equal("WTMP|COSTS| ", LastLaunch())
                lUI.DisplayHelp("H1")
                Assert.Equal("!HLP|H1|", LastLaunch())
                ' Mono can't start the help URL: the failure is logged, not thrown.
                WADBackendServices.LaunchDisplayHelp()
            Finally
                ' The settings are shared application settings, so they are cleared even when an
                ' assertion fails.
                PubSettings.AppSettings.HTMLHelpPattern = ""
                PubSettings.AppSettings.MDHelpPrefix = ""
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LoadStylesheets_AsksTheServerAndReportsSuccess_OrTheFailure()
        Using lSystem As New TestSystem()
            Assert.False(WADBackendMimeServices.LoadStylesheets())
            Assert.Equal(BExSBMsg.EnumBEXSBState.I, BExSBMgr.CurrentState)
            Assert.Equal("Stylesheets could not be loaded", BExSBMgr.CurrentText)
            ' One .css file in the server's BEx Stylesheets MIME folder is enough for success with
            ' state B.
            Dim lFolder = Path.Combine(lSystem.Folder, "MIME", "SAP", "PUBLIC", "BW", "BEx", "Stylesheets")
            Directory.CreateDirectory(lFolder)
            File.WriteAllText(Path.Combine(lFolder, "blue.css"), "body{}")
            Assert.True(WADBackendMimeServices.LoadStylesheets())
            Assert.Equal(BExSBMsg.EnumBEXSBState.B, BExSBMgr.CurrentState)
            Assert.Equal("Stylesheets successfully loaded", BExSBMgr.CurrentText)
        End Using
    End Sub

    <Fact>
    Public Sub AddDPToItParams_AddsTheRowOfEachSupportedType()
        ' Initialises the F4 services before AddDPToItParams is called.
        WADF4BackendServices.init()
        Dim lDoc As New XmlDocument
        lDoc.LoadXml(Page(DP("DP_1", "QUERY", "Q1") & DP("DP_2", "INFOCUBE", "IC1") & DP("DP_3", "QUERYVIEWID", "V1") & DP("DP_4", "EXTERNAL_DATA", "X")))
        Dim lParams As New rrxws.RSWEBPUB_T_PARAMETER
        Dim lKey As String = "K"
        ' The namespace argument is required, because the elements are in cBisp and a plain
        ' tag-name look-up misses them.
        For Each lNode As XmlElement In lDoc.GetElementsByTagName("data_provider", cBisp)
            ' Each call appends a parameter row and extends lKey by reference. The external-data
            ' provider adds nothing to either.
            WADF4HelpProvider.AddDPToItParams(lNode, lParams, lKey)
        Next
        ' Traced: K, then ;QU=Q1 from DP_1, ;IC=IC1 from DP_2 and ;QV=V1 from DP_3.
        Assert.Equal("K;QU=Q1;IC=IC1;QV=V1", lKey)
        Dim lRows As New List(Of String)
        For Each lRow In lParams
            lRows.Add(lRow.PARAMETER & "=" & lRow.VALUE)
        Next
        Assert.Equal({"QUERY=Q1", "INFOCUBE=IC1", "QUERYVIEWID=V1"}, lRows)
    End Sub

    <Fact>
    Public Sub UIHelpers_F4LookUpFillsTheMissingHalf()
        Dim lList As New Collection
        lList.Add(New F4Help With {.TechName = "0CUSTOMER", .Description = "Customer"})
        lList.Add(New F4Help With {.TechName = "0MATERIAL", .Description = "Material"})
        Dim lServices As New WADBackendUIServices
        Dim lText = "", lValue = "0MATERIAL"
        ' With the value 0MATERIAL and False, the description is looked up by technical name,
        ' giving Material.
        lServices.GetF4TechNameOrDesc(lList, lText, lValue, False)
        Assert.Equal("Material", lText)
        lText = "Customer"
        lValue = ""
        ' With the text Customer and True, the look-up runs the other way and fills the technical
        ' name 0CUSTOMER.
        lServices.GetF4TechNameOrDesc(lList, lText, lValue, True)
        Assert.Equal("0CUSTOMER", lValue)
        ' Not in the list: outside a dropdown the known half fills the other one.
        lText = ""
        lValue = "0PLANT"
        ' With True, an unknown value leaves the text empty; the call with False copies the value
        ' 0PLANT into the text.
        lServices.GetF4TechNameOrDesc(lList, lText, lValue, True)
        Assert.Equal("", lText)
        lServices.GetF4TechNameOrDesc(lList, lText, lValue, False)
        Assert.Equal("0PLANT", lText)
    End Sub

End Class
