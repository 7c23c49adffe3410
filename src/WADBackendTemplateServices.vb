' Loads, saves, locks, unlocks, deletes, downloads, uploads, validates and text-aligns Web
' templates and reusable library items through remote calls to the RZX2 and RSWAD function groups.
' Most public methods set a busy state and status-bar message and hand the work to a private
' worker whose name ends in Int, which brackets each remote call with State.ServerCall and
' State.Free. Loading a template fetches its XML source, rewrites one namespace and decodes
' entities, builds a WebTemplate from the header row, runs version update transformations and
' extracts large data. It can also merge included templates recursively by XSLT, download
' referenced MIME files, align texts on the server and load referenced library items. Saving
' reverses this by injecting large data and encoding entities before the set call. The only shared
' static state is a template reference that MergeTNTState holds during an include merge, so that
' ExpandNthNode can register include sources on it.
#Region " Imports "

Imports System.Xml
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX2
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExTrace
Imports com.sap.bi.et.common.HelperFunctions
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.common.BExSB.BExSBMsg
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.common.BExControls
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.conv

#End Region

''' <summary>
''' Every member except GetTemplateInfoFromFileName is Shared, so callers use the class without
''' creating an instance. The methods read and write the global WebTemplateFactory and
''' WebLibItemFactory registries and the global status bar.
''' </summary>
Public Class WADBackendTemplateServices

    ''' <summary>
    ''' Holds the template whose XML is being merged with its included templates. MergeTNTState sets
    ''' it before the merge and clears it afterwards, and ExpandNthNode reads it through
    ''' TemporaryTemplateReference to register each include source. Outside a merge it is Nothing,
    ''' so ExpandNthNode must only run inside MergeTNTState.
    ''' </summary>
    Private Shared mTemporaryTemplateReference As IWebTemplate

#Region "BackEnd Actions on Objects"


#Region " Create Template as Copy "

    ''' <summary>
    ''' Create a Template as a Copy of existing parent template.
    ''' Either load parent template in a quiet mode or get it directly from template list
    ''' Copy all parent data into the new Template.
    ''' Text of the new Template is set according to <code>iText</code>
    ''' Template created from the Copy template is not marked as New, meaning that it
    ''' can be worked on but the user doing it is not assumed to necessarily own it.
    ''' </summary>
    ''' <param name="iCopyTechname">Name of the Template to be used as Parent.</param>
    ''' <param name="iText">Text of the new Template after it is created.</param>
    ''' <returns>The newly created WebTemplate.</returns>
    Public Shared Function CreateTemplateAsCopy(ByVal iCopyTechname As String, ByVal iText As String) As WebTemplate

        Dim lnewTemplate As WebTemplate
        ' The new template is created first, with an empty technical name and the requested text.
        ' It is registered in the default factory before any lookup, so every return path below
        ' hands back this same object, even when the parent cannot be found.
        lnewTemplate = CType(WebTemplateFactory.DefInstance.CreateNewTemplate(False, "", iText), WebTemplate)

        Dim lcopy As WebTemplate
        ' A parent that is already open in the factory is copied directly, with no server round
        ' trip.
        lcopy = WebTemplateFactory.FindTemplateByTechName(iCopyTechname)
        If Not lcopy Is Nothing Then
            ' The Copy Template is loaded, use it to create the Copy.
            lnewTemplate.CopyContentFromTemplate(lcopy)
            ' The text is reassigned after CopyContentFromTemplate, so iText is the final text
            ' whatever the copy set.
            lnewTemplate.TxtLG = iText
            Return lnewTemplate

        End If
        ' Otherwise the parent is fetched from the backend. It is loaded without status
        ' (iWithStatus False), with a blank enqueue mode and as a copy (iAsCopy True), so the
        ' request carries AS_COPY "X" and places no lock.
        lcopy = CType(LoadTemplateBW(iCopyTechname, " ", WebTemplateFactory.DefInstance, "", False, True), WebTemplate)
        ' The text is set before the Nothing check, so the early return below also carries iText.
        lnewTemplate.TxtLG = iText  ' Reset Text !!!

        ' A missing parent is only traced. The caller still gets the blank new template rather
        ' than Nothing.
        If lcopy Is Nothing Then
            BExTrace.WriteLineADMIN("WARNING", "Backend Template " + iCopyTechname + " not present in  System " + CommunicationFactory.SAPConnection.TraceInfoStringShort)
            Return lnewTemplate
        End If
        lnewTemplate.CopyContentFromTemplate(lcopy)
        ' Dispose Copy Template, it was loaded as a Copy Only
        If Not WebTemplateFactory.FindTemplateByTechName(iCopyTechname) Is Nothing Then
            WebTemplateFactory.DeleteTemplate(lcopy)
        End If
        ' The text is set a third time because CopyContentFromTemplate ran after the earlier
        ' assignment.
        lnewTemplate.TxtLG = iText  ' Reset Text !!!
        Return lnewTemplate
    End Function

#End Region 'Create Template as Copy

#Region "Load templates from BW"
    ''' <summary>
    ''' Public loader. With iWithStatus True it shows a busy message before loading and an OK or
    ''' error message afterwards. With iWithStatus False it shows no message and only clears the
    ''' busy state. The result is the template from LoadTemplateIntBW, or Nothing on any failure.
    ''' </summary>
    Public Shared Function LoadTemplateBW(ByVal iTechName As String, ByVal iEnqueueMode As String, ByVal iTemplateFactory As IWebTemplateFactory, ByVal iTemplateFilePAth As String, Optional ByVal iWithStatus As Boolean = True, Optional ByVal iAsCopy As Boolean = False) As IWebTemplate

        Try
            If iWithStatus Then
                SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_LOADING_WEB_TEMPLATE", "Loading Template '&1' ...", iTechName))
            End If
            TraceLog("Loading Template '" + iTechName + "'...")

            ' Assigning to the function name sets the return value. Every later step reads
            ' LoadTemplateBW to choose trace and status text.
            LoadTemplateBW = LoadTemplateIntBW(iTechName, iEnqueueMode, iAsCopy)

            If (LoadTemplateBW Is Nothing) Then
                TraceLog("Loading Template '" + iTechName + "' failed")
            Else
                TraceLog("Loading Template '" + iTechName + "' OK")
            End If

            ' With status off, the busy state is stopped and no message is shown. With status on,
            ' only the OK or error status-bar message is set in this method.
            If Not iWithStatus Then

                SetBusyState(False, "")

            Else

                If (LoadTemplateBW Is Nothing) Then
                    BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_TEMPLATE_COULD_NOT_BE_LOADED", "Template could not be loaded"))
                Else
                    BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_TEMPLATE_LOADED", "Template was loaded."))
                End If

            End If
        Catch ex As System.Exception
            ' Any exception is traced and swallowed. The function then returns whatever
            ' LoadTemplateBW held at that point, which is Nothing if the worker itself threw.
            Log.Trace.Exception(ex)
        End Try

    End Function

    ''' <summary>
    ''' Worker for LoadTemplateBW. It makes one call that creates the table structures, then a
    ''' second call that fetches the template, and on return code 0 builds a registered WebTemplate
    ''' from the header row and source. It returns Nothing on a failed fetch or on unparsable XML,
    ''' and in the XML case it first closes the template it had created.
    ''' </summary>
    Private Shared Function LoadTemplateIntBW(ByVal iTechName As String _
                                            , ByVal iEnqueueMode As String _
                                            , Optional ByVal iAsCopy As Boolean = False) As IWebTemplate


        ' The local file is only read when the server returns an empty source. The name is the
        ' temp template folder plus the technical name plus ".htm".
        Dim lFilename As String = ConstructTemplateFilename(iTechName, GlobalConst.cTemplateTempFullPath)

        Log.Debug.Assert(GlobalConst.TrueWAD70, "Not this path, 70 only")

        Dim eownertext As String
        Dim txtClass As String
        Dim lTemplateSource As String
        Dim ls_TEMPLATE As RSDT_X_BTMPHEAD
        Dim ls_PARAMETER As RSDT_EPAR_OBJGET
        Dim lt_HEADTXT As RSDT_X_HEADTXTTable
        Dim lSubRc As Integer

        Dim lTemplate As WebTemplate

        Dim ltitle As String

        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_LOAD_WEB_TEMPLATE", "Load Template")

        Dim lBICS_PROV_T_MESSAGE As BICS_PROV_T_MESSAGE
        lBICS_PROV_T_MESSAGE = New BICS_PROV_T_MESSAGE

        Dim lt_WEBTEMPL As RSZW_X_TEMPLATETEXTTable

        ' This first call only allocates the head-text, message and template-text tables that the
        ' fetch below fills. Its return code is not checked before the fetch.
        State.ServerCall("RZX2.RZX2_BTMP_GET")
        Try
            CommunicationFactory.RZX2.RZX2_BTMP_GET_CreateTables(lt_HEADTXT, lBICS_PROV_T_MESSAGE, lt_WEBTEMPL)
            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, txtClass, "RZX2_BTMP_GET")
        Catch ex As Exception
            lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RZX2_BTMP_GET")
        End Try

        State.Free()

        Dim lt_OBJGET As RSDT_IPAR_OBJGET

        ' Request parameters: the object id is the technical name, the enqueue mode is passed
        ' through unchanged, and AS_COPY is "X" only when loading as a copy.
        lt_OBJGET = New RSDT_IPAR_OBJGET
        lt_OBJGET.OBJID = iTechName
        lt_OBJGET.ENQUEUE_MODE = iEnqueueMode
        lt_OBJGET.AS_COPY = IIf(iAsCopy, "X", "")

        eownertext = String.Empty
        State.ServerCall("RZX2.RZX2_BTMP_GET")
        Try
            ' The fetch returns the source string, the header row, the parameter structure, the
            ' head texts and the template texts. processRFCResult evaluates the messages and
            ' return code. An exception is turned into a return code by ProcessRFCException, so
            ' both routes end in the lSubRc check.
            CommunicationFactory.RZX2.RZX2_BTMP_GET(lt_OBJGET, lTemplateSource, txtClass, lSubRc, ls_TEMPLATE, ls_PARAMETER, lt_HEADTXT, lBICS_PROV_T_MESSAGE, lt_WEBTEMPL)
            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, txtClass, "RZX2_BTMP_GET")
        Catch ex As Exception
            lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RZX2_BTMP_GET")
        End Try
        State.Free()


        ' Only return code 0 builds a template. Any other value falls through to return Nothing.
        If lSubRc = 0 Then

            ' Rewrites one quoted namespace URI to another throughout the source. The surrounding
            ' double quotes are part of the search string, so only complete quoted attribute
            ' values are replaced and longer URIs that merely start the same way stay untouched.
            lTemplateSource = lTemplateSource.Replace("""http://bi.sap.com/bi/apollo""", """http://xml.sap.com/2005/01/bi/wad/bisp""")
            ' Reverses the entity encoding that StringUCEntityEncodeIfNecessary applies when a
            ' template is saved.
            lTemplateSource = WADHTMLEntities.StringUCEntityDecodeIfNecessary(lTemplateSource)

            ' Creates and registers the WebTemplate from the header row, with owner, timestamp and
            ' head and template texts. Later steps fill in its document.
            lTemplate = CreateTemplateFromRow(ls_TEMPLATE, lt_HEADTXT, lt_WEBTEMPL)

            ' An empty server source makes the template read its content from the local .htm file
            ' instead.
            If lTemplateSource = String.Empty Then

                SetXMLHTMLFromFile(lTemplate, lFilename, True)

            End If


            ' In Visual Basic a string compared with Nothing behaves like the empty string, so an
            ' empty source skips this whole block and keeps the content read from the file.
            If Not lTemplateSource = Nothing Then

                Dim ldoc As BExXMLDoc
                ldoc = New BExXMLDoc()
                ' If the source does not parse, the half-built template is closed before returning
                ' Nothing, so it does not stay in the factory.
                Try
                    ldoc.LoadXml(lTemplateSource)
                Catch
                    Log.Trace.Fail("Exception on Load Template XML from Backend. Exit")
                    WebTemplateFactory.CloseTemplate(lTemplate)
                    Return Nothing
                End Try

                ' Extract Large Data from XML
                WADsLargeData.extractLargeData(ldoc)

                ' Perform XML Transformation
                Dim lUpdateTransformationOK As Boolean
                ' Version-driven update of the document structure. If it fails, the raw server
                ' source is parsed again into ldoc, and its large data extracted again.
                lUpdateTransformationOK = PerformUpdateTransformationsIfNecessary(ldoc, ls_TEMPLATE.VERSION)

                ' When the update fails, the raw server source is parsed again into the same
                ' document and its large data extracted again. The template then gets the
                ' untransformed content instead of none.
                If Not lUpdateTransformationOK Then

                    Log.Trace.Fail("Update Failed. Original Web Template Source will be loaded.")
                    Try
                        ldoc.LoadXml(lTemplateSource)
                        WADsLargeData.extractLargeData(ldoc)

                    Catch
                        Log.Trace.Fail("Exception on Load Template XML from Backend. Exit")
                        WebTemplateFactory.CloseTemplate(lTemplate)
                        Return Nothing
                    End Try

                End If

                ' The possibly transformed document replaces the template's text and XML. Passing
                ' False stores no original 3.x text.
                SetXMLHTMLFromString(lTemplate, ldoc.OuterXml, False)

                ' The include merge runs only when the setting asks for it and the document text
                ' contains no "<bi:pattern" substring.
                If PubSettings.AppSettings.MergeTNTonLoad Then
                    If lTemplate.ValidDocumentText.IndexOf("<bi:pattern") = -1 Then
                        MergeTNTState(lTemplate)
                    End If
                End If

                ' MIME files are downloaded only against a backend of at least SP12.
                If info.Backend.isMinimumSP12 Then
                    AssureMimeImagesDownloaded(lTemplate)
                End If

            End If

            Dim isBoFoPubTemplate As Boolean = False


            ' Marks the template as existing on the backend. ReleaseLocks tests this flag before
            ' it sends any dequeue request.
            lTemplate.BEknown = True
            ' Sends the whole XML to the server for text alignment. This can replace the template
            ' XML through SetXMLFromStringDirect and can attach validation messages.
            AlignTextsofTemplateOnServer(lTemplate)

            ' Loads every referenced library item that is not yet open, each with a shared lock.
            MergeTemplateBackEndInformationLoadItemsNew(lTemplate)

            ' A copy is marked new, so a later save sends IS_NEW "X" and an enqueue request for
            ' it.
            If iAsCopy Then
                lTemplate.IsNew = True
            Else
                lTemplate.IsNew = False
            End If

            ' Cleared last, after alignment and merging have changed the XML, so the template
            ' opens as unmodified.
            lTemplate.IsModified = False

            Return lTemplate

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Performs XML transformation on the Document if necessary. 
    ''' Returns false when an update is required but fails.
    ''' </summary>
    ''' <param name="iWebTemplateSource">The document to be updated, if an update is necessary.</param>
    ''' <param name="iVersionNumber">The file version number.</param>
    ''' <returns>False when an update is required but failed.</returns>
    Private Shared Function PerformUpdateTransformationsIfNecessary(ByRef iWebTemplateSource As BExXMLDoc, ByVal iVersionNumber As Integer) As Boolean

        ' Thin wrapper. The document is passed ByRef straight through, so if the version service
        ' assigns a different document the caller's variable receives it.
        Return WADVersionServices.PerformUpdateTransformationIfNecessary(iWebTemplateSource, iVersionNumber)

    End Function

    ''' <summary>
    ''' Fetches only the XML of a template, without creating a WebTemplate. Include merging uses it.
    ''' It returns Nothing when the table call or fetch fails, when the XML does not parse, or when
    ''' not on the 70 path.
    ''' </summary>
    Private Shared Function LoadTemplateSourceXMLDoc(ByVal iTechName As String) As BExXMLDoc

        Dim lSubRc As Integer
        Dim lTemplateSource As String
        Dim txtClass As String
        Dim ls_TEMPLATE As RSDT_X_BTMPHEAD
        Dim ls_PARAMETER As RSDT_EPAR_OBJGET
        Dim lt_HEADTXT As RSDT_X_HEADTXTTable
        Dim lt_WEBTEMPL As RSZW_X_TEMPLATETEXTTable
        Dim ltitle As String

        ' Only the 70 backend path is supported. Any other system logs a failure and returns
        ' Nothing.
        If GlobalConst.TrueWAD70 Then

            ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_LOAD_WEB_TEMPLATE", "Load Template")
            Dim lBICS_PROV_T_MESSAGE As BICS_PROV_T_MESSAGE = New BICS_PROV_T_MESSAGE

            State.ServerCall("RZX2.RZX2_BTMP_GET")
            Try
                CommunicationFactory.RZX2.RZX2_BTMP_GET_CreateTables(lt_HEADTXT, lBICS_PROV_T_MESSAGE, lt_WEBTEMPL)
                WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, txtClass, "RZX2_BTMP_GET")
            Catch ex As Exception
                lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RZX2_BTMP_GET")
            End Try
            State.Free()

            ' Unlike LoadTemplateIntBW, a nonzero return code from the table creation stops here
            ' before the fetch.
            If lSubRc <> 0 Then
                Return Nothing
            End If

            Dim lt_OBJGET As RSDT_IPAR_OBJGET
            lt_OBJGET = New RSDT_IPAR_OBJGET
            lt_OBJGET.OBJID = iTechName
            ' The include source is read without a lock (blank enqueue mode) and as a copy.
            lt_OBJGET.ENQUEUE_MODE = " "
            lt_OBJGET.AS_COPY = "X"

            Dim eownertext As String
            eownertext = String.Empty

            ' The fetch starts with an empty message container and an empty class text instead of
            ' reusing those from the table-creation call.
            lBICS_PROV_T_MESSAGE = New BICS_PROV_T_MESSAGE
            txtClass = ""

            State.ServerCall("RZX2.RZX2_BTMP_GET")
            Try
                CommunicationFactory.RZX2.RZX2_BTMP_GET(lt_OBJGET, lTemplateSource, txtClass, lSubRc, ls_TEMPLATE, ls_PARAMETER, lt_HEADTXT, lBICS_PROV_T_MESSAGE, lt_WEBTEMPL)
                WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, txtClass, "RZX2_BTMP_GET")
            Catch ex As Exception
                lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RZX2_BTMP_GET")
            End Try
            State.Free()

            If lSubRc <> 0 Then
                Return Nothing
            End If

            ' Same namespace rewrite and entity decoding as LoadTemplateIntBW, so included sources
            ' match the main template's namespace.
            lTemplateSource = lTemplateSource.Replace("""http://bi.sap.com/bi/apollo""", """http://xml.sap.com/2005/01/bi/wad/bisp""")
            lTemplateSource = WADHTMLEntities.StringUCEntityDecodeIfNecessary(lTemplateSource)

            Dim ldoc As BExXMLDoc
            ldoc = New BExXMLDoc()
            Try
                ldoc.LoadXml(lTemplateSource)

                ' Runs the version update on the include document. Unlike the main load, no
                ' large-data extraction happens here.
                Dim lUpdateTransformationOK As Boolean = PerformUpdateTransformationsIfNecessary(ldoc, ls_TEMPLATE.VERSION)

                ' When the update fails, the raw source is parsed again, so the include is merged
                ' untransformed rather than dropped.
                If Not lUpdateTransformationOK Then
                    Log.Trace.Fail("Update Failed. Original Web Template Source will be loaded.")
                    Try
                        ldoc.LoadXml(lTemplateSource)
                    Catch
                        Log.Trace.Fail("Exception on Load Template XML from Backend. Exit")
                        Return Nothing
                    End Try
                End If

                Return ldoc

            Catch ex As Exception
                Log.Debug.Exception("Illegal XML for Template " + iTechName + " in TNT Merge ", ex)
                Return Nothing
            End Try

        Else

            Log.Trace.Fail("Should not call against 3.x System")
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Replaces a template's XML with the version in which every include item is expanded. The
    ''' shared reference is set only for the duration of the merge, because ExpandNthNode needs the
    ''' template in order to register include sources.
    ''' </summary>
    Public Shared Sub MergeTNTState(ByVal iTemplate As IWebTemplate)

        TemporaryTemplateReference = iTemplate
        ' The merge works on the template's current XML and returns a document. The template
        ' object is only updated on the next step.
        Dim lMergedDoc As BExXMLDoc = MergeTnt(CType(iTemplate, WebTemplate).XML)
        ' Writes the merged document back as both document text and XML. False means no original
        ' 3.x text is stored.
        SetXMLHTMLFromString(iTemplate, lMergedDoc.OuterXml, False)
        TemporaryTemplateReference = Nothing

    End Sub

    ''' <summary>
    ''' Collects every MIME repository path that the template references and writes those files to
    ''' the local temp MIME folder. Four passes read img src, the url(...) entries in style
    ''' attributes, script src and link href, all in the h: namespace of BINamespaceManager.
    ''' </summary>
    Private Shared Sub AssureMimeImagesDownloaded(ByVal iTemplate As IWebTemplate)

        Dim lMimePaths As ArrayList
        Dim lNodes As XmlNodeList
        Dim lXPath As String
        Dim lMimeFiles As BexMime.Services.BExMimeFileList
        Dim lMimeException As Exception

        Try
            lXPath = "//h:img"
            lNodes = CType(iTemplate, WebTemplate).XML.SelectNodes(lXPath, BINamespaceManager.xmlnsmgr)
            lMimePaths = New ArrayList()

            For Each lImage As XmlElement In lNodes
                If lImage.HasAttribute("src") Then
                    Dim lSrc As String = lImage.GetAttribute("src")
                    Dim lIsMime As Boolean = JustifyPath(lSrc)
                    If lIsMime Then
                        lMimePaths.Add(lSrc)
                    End If
                End If
            Next

            lXPath = "//h:*[@style]"
            lNodes = CType(iTemplate, WebTemplate).XML.SelectNodes(lXPath, BINamespaceManager.xmlnsmgr)

            For Each lStyled As XmlElement In lNodes
                If lStyled.HasAttribute("style") Then
                    Dim lStyle As String = lStyled.GetAttribute("style")
                    Dim lStyleUrls As New ArrayList()
                    ' JustifyPathStyle returns Nothing when the style has no url( or has a url(
                    ' that is not a MIME path. Each URL it returns still carries the scheme
                    ' prefix, which JustifyPath strips below.
                    lStyleUrls = JustifyPathStyle(lStyle)
                    If Not lStyleUrls Is Nothing Then
                        For Each lUrl As String In lStyleUrls
                            Dim lIsMime As Boolean = JustifyPath(lUrl)
                            If lIsMime Then
                                lMimePaths.Add(lUrl)
                            End If
                        Next
                    End If
                End If
            Next

            lXPath = "//h:script"
            lNodes = CType(iTemplate, WebTemplate).XML.SelectNodes(lXPath, BINamespaceManager.xmlnsmgr)

            For Each lScript As XmlElement In lNodes
                If lScript.HasAttribute("src") Then
                    Dim lSrc As String = lScript.GetAttribute("src")
                    Dim lIsMime As Boolean = JustifyPath(lSrc)
                    If lIsMime Then
                        lMimePaths.Add(lSrc)
                    End If
                End If
            Next

            lXPath = "//h:link"
            lNodes = CType(iTemplate, WebTemplate).XML.SelectNodes(lXPath, BINamespaceManager.xmlnsmgr)

            For Each lLink As XmlElement In lNodes
                If lLink.HasAttribute("href") Then
                    Dim lHref As String = lLink.GetAttribute("href")
                    Dim lIsMime As Boolean = JustifyPath(lHref)
                    If lIsMime Then
                        lMimePaths.Add(lHref)
                    End If
                End If
            Next

            ' The MIME service is only called when at least one path was found. Each returned file
            ' is written below the temp path plus "bw/MIME".
            If lMimePaths.Count > 0 Then
                lMimeFiles = BexMime.Services.GetBexMimeFiles(lMimePaths, lMimeException)
                For Each lMimeFile As BexMime.Services.BExMimeFile In lMimeFiles.Values
                    lMimeFile.DumpImageToFile(BExFileServices.GetTempPathFN() + "bw/MIME")
                Next
            End If

        Catch ex As Exception
            ' Any failure is logged and swallowed, so a missing image does not stop the template
            ' load that called this method.
            Log.Trace.Exception(ex, "Mimes Load failed")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the MIME repository URLs inside the url(...) entries of a CSS style string, with
    ''' "/mime" removed after the "bw" segment. The result is Nothing when there is no url(, when a
    ''' closing parenthesis is missing, or when any entry is not a MIME path, even if earlier
    ''' entries matched.
    ''' </summary>
    Private Shared Function JustifyPathStyle(ByVal lStyle As String) As ArrayList

        Try
            Dim lUrls As New ArrayList()
            Dim lLength, lEnd, lPrevStart As Integer
            Dim lStart As Integer = 0
            lPrevStart = 0
            lEnd = 0

            Try
                ' The search runs on a lowercased copy so that "URL(" also matches. The found
                ' index is then used on the original string.
                lStart = lStyle.ToLower().IndexOf("url(")
                If lStart = -1 Then
                    Return Nothing
                End If
                ' Adding 4 skips "url(", so lStart points at the first character of the URL.
                lStart = lStart + 4
            Catch ex As Exception
                ' Setting lPrevStart equal to lStart makes the loop condition false. Otherwise
                ' lPrevStart is 0 and lStart is at least 4, so the loop is entered.
                lPrevStart = lStart
            End Try

            Do While Not lPrevStart.Equals(lStart)

                Dim lUrl As String

                Try
                    lEnd = lStyle.IndexOf(")", lStart)
                    If lEnd = -1 Then
                        Return Nothing
                    End If
                Catch ex As Exception
                    Log.Debug.Exception(ex, "closing braket missing in url")
                    Return Nothing
                End Try

                lLength = lEnd - lStart
                lUrl = lStyle.Substring(lStart, lLength)

                ' Backslashes become slashes, and a "/mime" segment right after "bw" is removed.
                ' Unlike JustifyPath, the scheme prefix is kept.
                If lUrl.ToLower().StartsWith("bwmimerep:///sap/bw/") Then
                    lUrl = lUrl.Replace("\", "/")
                    If lUrl.ToLower().StartsWith("bwmimerep:///sap/bw/mime") Then
                        lUrl = "bwmimerep:///sap/bw" + lUrl.Substring("bwmimerep:///sap/bw/mime".Length)
                    End If
                    lUrls.Add(lUrl)
                    ' lPrevStart keeps the old start, and the next search begins at the closing
                    ' parenthesis. A further url( moves lStart past it; none sets both values to
                    ' -1.
                    lPrevStart = lStart
                    Try
                        lStart = lStyle.ToLower().IndexOf("url(", lEnd)
                        If lStart = -1 Then
                            lPrevStart = lStart
                        Else
                            lStart = lStart + 4
                        End If
                    Catch ex As Exception
                        lPrevStart = lStart
                    End Try
                Else
                    Return Nothing
                End If

            Loop

            Return lUrls

        Catch ex As Exception
            Log.Trace.Exception(ex, "url path is not define correctly in Style")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Normalizes a path ByRef and reports whether it is a MIME repository path. Only paths
    ''' starting with the scheme prefix (compared case-insensitively) return True. They get
    ''' backslashes turned into slashes, a "/mime" segment after "bw" removed, and the scheme prefix
    ''' replaced by "/". An exception is logged and the function returns its default, False.
    ''' </summary>
    Private Shared Function JustifyPath(ByRef lPath As String) As Boolean

        Try
            If lPath.ToLower().StartsWith("bwmimerep:///sap/bw/") Then
                lPath = lPath.Replace("\", "/")
                If lPath.ToLower().StartsWith("bwmimerep:///sap/bw/mime") Then
                    lPath = "bwmimerep:///sap/bw" + lPath.Substring("bwmimerep:///sap/bw/mime".Length)
                End If
                If lPath.ToLower().StartsWith("bwmimerep:///") Then
                    lPath = "/" + lPath.Substring("bwmimerep:///".Length)
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            Log.Trace.Exception(ex, "File Justify for: '" + lPath + "' failed.")
        End Try

    End Function

    Private Shared Property TemporaryTemplateReference() As IWebTemplate
        Get
            Return mTemporaryTemplateReference
        End Get
        Set(ByVal value As IWebTemplate)
            mTemporaryTemplateReference = value
        End Set
    End Property

    ''' <summary>
    ''' Entry point of the include merge. It expands all nesting levels starting at depth 0, then
    ''' removes helper TEMPLATE parameters marked temp='X' and finally applies the cleanse rule to
    ''' the merged document in place.
    ''' </summary>
    Private Shared Function MergeTnt(ByVal iDoc As BExXMLDoc) As BExXMLDoc

        Dim lParam As XmlElement
        Dim lParamNodes As XmlNodeList
        Dim lMergedDoc As BExXMLDoc = MergeTnt(iDoc, 0)

        ' The matching parameters are first copied into a list. Removing them directly while
        ' enumerating the selected node list could disturb that enumeration.
        lParamNodes = lMergedDoc.SelectNodes("//bi:param[@name='TEMPLATE' and @temp='X']", BINamespaceManager.xmlnsmgr)

        If lParamNodes.Count > 0 Then
            Dim lParamsToRemove As New ArrayList(lParamNodes.Count)
            For Each lParam In lParamNodes
                lParamsToRemove.Add(lParam)
            Next
            For Each lParam In lParamsToRemove
                lParam.ParentNode.RemoveChild(lParam)
            Next
        End If

        Return lMergedDoc.TransformInplaceByRule(wadconst.rules.TemplateMergeTnTCleanse.rule, Nothing)

    End Function

    ''' <summary>
    ''' Expands every include item at exactly iDepth levels of include nesting, then recurses one
    ''' level deeper. Recursion stops when a level has no include items left.
    ''' </summary>
    Private Shared Function MergeTnt(ByVal iDoc As BExXMLDoc, ByVal iDepth As Integer) As BExXMLDoc

        Dim lResultDoc As BExXMLDoc
        Dim lItem As XmlElement
        Dim lItemNodes As XmlNodeList
        ' Selects include items with a TEMPLATE parameter that have exactly iDepth include-item
        ' ancestors. Depth 0 picks the top-level includes. After they are expanded, includes
        ' brought in by their sources sit inside them and are picked up at depth 1.
        Dim lXPath As String = "//bi:item[@type='TEMPLATE_INCLUDE_ITEM' and count(ancestor::bi:item[@type='TEMPLATE_INCLUDE_ITEM']) = " + iDepth.ToString() + " and bi:param[@name='TEMPLATE'] ]"

        lItemNodes = iDoc.SelectNodes(lXPath, BINamespaceManager.xmlnsmgr)

        If lItemNodes Is Nothing OrElse lItemNodes.Count = 0 Then
            Return iDoc
        End If

        lResultDoc = iDoc

        ' Each expansion is a transform that yields a new document, which is fed to the next item.
        ' The nodes in lItemNodes still belong to the original document, but ExpandNthNode reads
        ' from them only the TEMPLATE parameter and the name attribute, which become XSLT
        ' parameters.
        For Each lItem In lItemNodes
            lResultDoc = ExpandNthNode(lResultDoc, lItem, iDepth)
        Next

        Return MergeTnt(lResultDoc, iDepth + 1)

    End Function

    ''' <summary>
    ''' Expands one include item. It reads the included template's name and the item name, fetches
    ''' the included source, registers it on the template being merged, and returns the document
    ''' transformed by the merge rule. Any missing piece returns the input document unchanged.
    ''' </summary>
    Private Shared Function ExpandNthNode(ByVal iDoc As BExXMLDoc, ByVal iNode As XmlElement, ByVal iDepth As Integer) As BExXMLDoc

        Dim lArguments As New BExXSLTArgumentList()
        Dim lIncludeDoc As BExXMLDoc
        Dim lItemName As String
        ' "%NV%" is the default returned when the item has no TEMPLATE parameter, which marks an
        ' item with nothing to include.
        Dim lTemplateName As String = WADsBIXDoc.Simple.getParameterValueOrDefault(iNode, "TEMPLATE", "%NV%")

        lItemName = iNode.GetAttribute("name")

        If lTemplateName = "%NV%" Then
            Return iDoc
        End If

        If lItemName = String.Empty Then
            Return iDoc
        End If

        lIncludeDoc = New BExXMLDoc()
        ' Looks for the include source among the open templates first, then on the backend. If
        ' neither has it, this item stays unexpanded.
        If Not RetrieveTemplateSource(lTemplateName, lIncludeDoc) Then
            Return iDoc
        End If

        ' Requires TemporaryTemplateReference to be set, which MergeTNTState does.
        TemporaryTemplateReference.addIncludeTemplateSource(lTemplateName, lIncludeDoc)

        ' The merge rule receives the included template name, the include item name, the depth as
        ' text and the include document as a node-set parameter.
        lArguments.AddParam("TNTTEMPLATENAME", lTemplateName)
        lArguments.AddParam("TNTITEMNAME", lItemName)
        lArguments.AddParam("TNTLEVEL", iDepth.ToString())
        lArguments.AddXMLDoc("TNTINCLUDEFILE", lIncludeDoc)

        ' TransformByRule returns the transformed document, which MergeTnt uses as input for the
        ' next item.
        Return iDoc.TransformByRule(wadconst.rules.TemplateMergeTnT.rule, lArguments)

    End Function

    ''' <summary>
    ''' Returns True with eIncdoc set to the XML of an open template of that name if there is one,
    ''' otherwise to the XML fetched from the backend. Returns False when neither source yields a
    ''' document.
    ''' </summary>
    Private Shared Function RetrieveTemplateSource(ByVal lTemplateName As String, ByRef eIncdoc As BExXMLDoc) As Boolean

        Dim lTemplate As WebTemplate = WebTemplateFactory.FindTemplateByTechName(lTemplateName)

        If Not lTemplate Is Nothing Then
            eIncdoc = lTemplate.XML
            Return True
        End If

        eIncdoc = LoadTemplateSourceXMLDoc(lTemplateName)

        If Not eIncdoc Is Nothing Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Import Template from File.
    ''' </summary>
    ''' <param name="iFilename">The Name of the File where Template is to be found.</param>
    ''' <param name="iTechName">The Technical Name under which the Template is to be imported.</param>
    ''' <param name="iTemplateFactory">The Template Factory where the template is to be created.</param>
    ''' <returns>The <code>WebTemplate</code> object created or null if errors occured during creation.</returns>
    ''' <remarks>Pure File operation in 70 because we cannot create Objects in BW at this stage.</remarks>
    Public Shared Function ImportTemplateFromFile(ByVal iFilename As String _
                                                , ByVal iTechName As String _
                                                , ByVal iTemplateFactory As IWebTemplateFactory _
                                                , Optional ByVal iWithStatus As Boolean = True _
                                                ) As WebTemplate
        ' Unlike most wrappers here, the busy state is set through SetBusyStateWAD under the fixed
        ' "WAD" key.
        BExSBMgr.SetBusyStateWAD("WAD", True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_IMPORTING_TEMPLATE_FROM_FILE", "Importing Template from file '&1' ...", iFilename))

        ImportTemplateFromFile = CType(ImportTemplateInt(iFilename, iTechName, iTemplateFactory), WebTemplate)

        ' Without status, only the busy state is cleared. With status, a failure clears the busy
        ' state and shows an error, while a success only shows the OK message.
        If Not iWithStatus Then

            BExSBMgr.SetBusyStateWAD("WAD", False)

        Else

            If (ImportTemplateFromFile Is Nothing) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_TEMPLATE_COULD_NOT_BE_IMPORTED", "Template could not be imported"))
                BExSBMgr.SetBusyStateWAD("WAD", False)
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_IMPORTED_TEMPLATE", "Template was imported."))
            End If

        End If

        Return ImportTemplateFromFile

    End Function

#End Region 'Load templates from BW

#Region "Actions on Library Items"
    ''' <summary>
    ''' Deletes a reusable library item through the open/save service, which receives the item type,
    ''' the expert-mode setting and a formatted title. Tracing and status follow the result's
    ''' Deleted flag. The busy state is cleared whether or not status is shown.
    ''' </summary>
    Public Shared Function DeleteWebLibItem(ByVal iWebLibItem As WebLibItem, Optional ByVal iWithStatus As Boolean = True) As Boolean

        Dim lOsDeleteResult As BExOpenSaveServices.OSDeleteResult

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_DELETE_WEB_ITEM", "Deleting IWeb Item '&1' ...", iWebLibItem.TechName))
        TraceLog("Deleting Item '" + iWebLibItem.TechName + "'...")

        Try
            lOsDeleteResult = WADOSDialogues.IOpenSaveService.DeleteObject( _
                BExObjectType.IWebITEM _
                , iWebLibItem.TechName _
                , False _
                , PubSettings.AppSettings.ExpertMode _
                , True _
                , Nothing _
                , WADR3Text.WADText("653", "Delete Reusable Web Item &1 ...", iWebLibItem.TechName))
        Catch ex As System.Exception
            ' A service exception is logged. The result is then read from lOsDeleteResult as it
            ' stands after the failed call.
            Log.Trace.Exception(ex, "Open Save Services Failure. Breaking the Action.")
        End Try


        DeleteWebLibItem = lOsDeleteResult.Deleted

        If (DeleteWebLibItem = False) Then
            TraceLog("Deleting Item '" + iWebLibItem.TechName + "' failed")
        Else
            TraceLog("Deleting Item '" + iWebLibItem.TechName + "' OK")
        End If


        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            SetBusyState(False, "")

            If (DeleteWebLibItem = False) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_ITEM_COULD_NOT_BE_DELETED", "Item could not be deleted."))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_ITEM_DELETED", "Item was deleted."))
            End If

        End If

    End Function


    ''' <summary>
    ''' Loads the item with enqueue mode "E", for which LoadRUWebItemInt sets IsLocked to True.
    ''' </summary>
    Public Shared Function OpenAndLockItemForModify(ByVal iItem As WebLibItem) As WebLibItem
        Return LoadWebLibItem(iItem.TechName, "E")
    End Function

    Public Shared Function DequeueItem(ByVal iItem As WebLibItem, ByVal iDequeueMode As String, Optional ByVal iWithStatus As Boolean = True) As Boolean

        ' A Nothing item returns False at once, with no busy state or message.
        If (iItem Is Nothing) Then Exit Function

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_UNLOCKING_WEB_ITEM", "Unlocking IWeb item '&1' ...", iItem.TechName))

        ' Releases the lock on an object of type "BITM" with the given mode. The result is True
        ' unless HandleSubRc reports logged messages.
        DequeueItem = DequeueObjectInt(iItem.TechName, "BITM", iDequeueMode)

        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            If (DequeueItem = False) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_ITEM_COULD_NOT_BE_UNLOCKED", "Item could not be unlocked"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_ITEM_UNLOCKED", "Item was unlocked."))
            End If

        End If

    End Function
    Public Shared Function DequeueTemplate(ByVal iTemplate As IWebTemplate, ByVal iDequeueMode As String, Optional ByVal iWithStatus As Boolean = True) As Boolean

        ' A Nothing template returns False at once. Otherwise the lock on type "BTMP" is released
        ' with the given mode.
        If (iTemplate Is Nothing) Then Exit Function

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_UNLOCKING_WEB_TEMPLATE", "Unlocking IWeb template '&1' ...", iTemplate.TechName))

        DequeueTemplate = DequeueObjectInt(iTemplate.TechName, "BTMP", iDequeueMode)

        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            If (DequeueTemplate = False) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_TEMPLATE_COULD_NOT_BE_UNLOCKED", "Template could not be unlocked"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_TEMPLATE_UNLOCKED", "Template was unlocked"))
            End If

        End If

    End Function

    Private Shared Function DequeueLibrary(ByVal iLibrary As IWebTemplate, ByVal iDequeueMode As String, Optional ByVal iWithStatus As Boolean = True) As Boolean

        ' A Nothing library returns False at once. Otherwise the lock on type "IL" is released
        ' with the given mode.
        If (iLibrary Is Nothing) Then Exit Function

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_UNLOCKING_LIB", "Unlocking Item library '&1' ...", iLibrary.TechName))

        DequeueLibrary = DequeueObjectInt(iLibrary.TechName, "IL", iDequeueMode)

        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            If (DequeueLibrary = False) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_LIB_COULD_NOT_BE_UNLOCKED", "Item library could not be unlocked"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_LIB_UNLOCKED", "Item library was unlocked"))
            End If

        End If

    End Function

#End Region

#Region "Release Locks on Close"

    Public Shared Sub ReleaseLocks(ByVal iWebLibItem As WebLibItem)

        ' Two separate dequeue calls, with mode "X" and then "S", release both lock modes. Each
        ' call sets its own status message, so the message from the "S" call is the one left
        ' showing.
        DequeueItem(iWebLibItem, "X", True)
        DequeueItem(iWebLibItem, "S", True)

    End Sub

    Public Shared Sub ReleaseLocks(ByVal iTemplate As IWebTemplate)

        Dim lt_OBJDEQUEUE As RSZW_IPAR_OBJDEQUEUETable
        Dim lMessageLogged As Boolean
        Dim ltitle As String
        Dim lSubRc As Integer


        ' Templates the backend has never seen, and any template while disconnected, return
        ' without a server call.
        If Not iTemplate.BEknown Then Exit Sub
        If Not CommunicationFactory.Connected Then Exit Sub

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_RELEASING_LOCKS", "Releasing locks ..."))

        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_UNLOCK_OBJECT", "Unlock Object")
        State.ServerCall("RZX2.RZX2_OBJECT_DEQUEUE")
        CommunicationFactory.RZX2.RZX2_OBJECT_DEQUEUE_CreateTables(lt_OBJDEQUEUE)
        State.Free()
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessageLogged)
            If lMessageLogged Then
                SetBusyState(False)
                Exit Sub
            End If
        End If

        Dim ls_OBJDEQUEUE As RSZW_IPAR_OBJDEQUEUE

        ' One request row releases the exclusive ("X") lock on the template under type "BTMP".
        ls_OBJDEQUEUE = CType(lt_OBJDEQUEUE.AddNew, RSZW_IPAR_OBJDEQUEUE)
        ls_OBJDEQUEUE.OBJID = iTemplate.TechName
        ls_OBJDEQUEUE.OBJTYPE = "BTMP"
        ls_OBJDEQUEUE.DEQUEUE_MODE = "X"
        State.ServerCall("RZX2.RZX2_OBJECT_DEQUEUE")
        CommunicationFactory.RZX2.RZX2_OBJECT_DEQUEUE(lSubRc, lt_OBJDEQUEUE)
        State.Free()
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessageLogged)
            If lMessageLogged Then
                SetBusyState(False)
                Exit Sub
            End If
        End If

        BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_LOCKS_RELEASED", "Locks were released."))

    End Sub

    ''' <summary>
    ''' Requests an exclusive lock on the template (type "HT") and a shared lock on every library
    ''' item it uses (type "IT"), all in one enqueue call. The row types are the ones used with 3.5
    ''' objects.
    ''' </summary>
    Private Shared Sub SetLocks35(ByVal iTemplate As IWebTemplate)

        Dim lt_OBJENQUEUE As RSZW_IPAR_OBJENQUEUETable
        Dim lMessageLogged As Boolean
        Dim ltitle As String
        Dim lSubRc As Integer

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_SETTING_LOCKS", "Setting locks ..."))

        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_LOCK_OBJECT", "Lock Object")
        State.ServerCall("RZX2.RZX2_OBJECT_DEQUEUE")
        CommunicationFactory.RZX2.RZX2_OBJECT_ENQUEUE_CreateTables(lt_OBJENQUEUE)
        State.Free()
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessageLogged)
            If lMessageLogged Then
                SetBusyState(False)
                Exit Sub
            End If
        End If

        Dim ls_OBJENQUEUE As RSZW_IPAR_OBJENQUEUE

        ls_OBJENQUEUE = CType(lt_OBJENQUEUE.AddNew, RSZW_IPAR_OBJENQUEUE)
        ls_OBJENQUEUE.OBJID = iTemplate.TechName
        ls_OBJENQUEUE.OBJTYPE = "HT"
        ls_OBJENQUEUE.ENQUEUE_MODE = "X"

        ' UsedItems with False excludes renderers, and each value is the item's XML element, from
        ' which WebLibItem.TechName reads the id.
        For Each lLibItem As XmlElement In UsedItems(iTemplate, False).Values
            ls_OBJENQUEUE = CType(lt_OBJENQUEUE.AddNew, RSZW_IPAR_OBJENQUEUE)
            ls_OBJENQUEUE.OBJID = WebLibItem.TechName(lLibItem)
            ls_OBJENQUEUE.OBJTYPE = "IT"
            ls_OBJENQUEUE.ENQUEUE_MODE = "S"
        Next

        State.ServerCall("RZX2.RZX2_OBJECT_DEQUEUE")
        CommunicationFactory.RZX2.RZX2_OBJECT_ENQUEUE(lSubRc, lt_OBJENQUEUE)
        State.Free()
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessageLogged)
            If lMessageLogged Then
                SetBusyState(False)
                Exit Sub
            End If
        End If

        BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_LOCKS_RELEASED", "Locks were released."))

    End Sub


    ''' <summary>
    ''' Same lock request as SetLocks35 but with the 70 object types: "BTMP" exclusive for the
    ''' template and "BITM" shared for each used item. DeleteTemplateInt calls it after a failed
    ''' delete.
    ''' </summary>
    Private Shared Sub SetLocks70(ByVal iTemplate As IWebTemplate)

        Dim lt_OBJENQUEUE As RSZW_IPAR_OBJENQUEUETable
        Dim lMessageLogged As Boolean
        Dim ltitle As String
        Dim lSubRc As Integer

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_SETTING_LOCKS", "Setting locks ..."))

        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_LOCK_OBJECT", "Lock Object")
        State.ServerCall("RZX2.RZX2_OBJECT_DEQUEUE")
        CommunicationFactory.RZX2.RZX2_OBJECT_ENQUEUE_CreateTables(lt_OBJENQUEUE)
        State.Free()
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessageLogged)
            If lMessageLogged Then
                SetBusyState(False)
                Exit Sub
            End If
        End If

        Dim ls_OBJENQUEUE As RSZW_IPAR_OBJENQUEUE

        ls_OBJENQUEUE = CType(lt_OBJENQUEUE.AddNew, RSZW_IPAR_OBJENQUEUE)
        ls_OBJENQUEUE.OBJID = iTemplate.TechName
        ls_OBJENQUEUE.OBJTYPE = "BTMP"
        ls_OBJENQUEUE.ENQUEUE_MODE = "X"

        Dim lUsedItems As Hashtable = UsedItems(iTemplate, False)
        ' Unlike SetLocks35, a Nothing result from UsedItems is tolerated, and then only the
        ' template row is sent.
        If Not lUsedItems Is Nothing Then
            For Each lLibItem As XmlElement In lUsedItems.Values
                ls_OBJENQUEUE = CType(lt_OBJENQUEUE.AddNew, RSZW_IPAR_OBJENQUEUE)
                ls_OBJENQUEUE.OBJID = WebLibItem.TechName(lLibItem)
                ls_OBJENQUEUE.OBJTYPE = "BITM"
                ls_OBJENQUEUE.ENQUEUE_MODE = "S"
            Next
        End If

        State.ServerCall("RZX2.RZX2_OBJECT_DEQUEUE")
        CommunicationFactory.RZX2.RZX2_OBJECT_ENQUEUE(lSubRc, lt_OBJENQUEUE)
        State.Free()
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessageLogged)
            If lMessageLogged Then
                SetBusyState(False)
                Exit Sub
            End If
        End If

        BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_LOCKS_RELEASED", "Locks were released."))

    End Sub

    ''' <summary>
    ''' Sends one dequeue row built from the given id, type and mode. It returns True unless a
    ''' nonzero return code makes HandleSubRc report logged messages, in which case the function
    ''' returns its default, False. A nonzero code without logged messages still yields True.
    ''' </summary>
    Friend Shared Function DequeueObjectInt(ByVal iObjID As String, ByVal iObjType As String, ByVal iDequeueMode As String) As Boolean

        Dim lt_OBJDEQUEUE As RSZW_IPAR_OBJDEQUEUETable
        Dim lMessageLogged As Boolean
        Dim ltitle As String
        Dim lSubRc As Integer

        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_UNLOCK_OBJECT", "Unlock Object")
        State.ServerCall("RZX2.RZX2_OBJECT_DEQUEUE")
        CommunicationFactory.RZX2.RZX2_OBJECT_DEQUEUE_CreateTables(lt_OBJDEQUEUE)
        State.Free()
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessageLogged)
            If lMessageLogged Then Exit Function
        End If

        Dim ls_OBJDEQUEUE As RSZW_IPAR_OBJDEQUEUE

        ls_OBJDEQUEUE = CType(lt_OBJDEQUEUE.AddNew, RSZW_IPAR_OBJDEQUEUE)
        ls_OBJDEQUEUE.OBJID = iObjID
        ls_OBJDEQUEUE.OBJTYPE = iObjType
        ls_OBJDEQUEUE.DEQUEUE_MODE = iDequeueMode
        State.ServerCall("RZX2.RZX2_OBJECT_DEQUEUE")
        CommunicationFactory.RZX2.RZX2_OBJECT_DEQUEUE(lSubRc, lt_OBJDEQUEUE)
        State.Free()

        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessageLogged)
            If lMessageLogged Then Exit Function
        End If

        Return True

    End Function


#End Region 'Release Locks on Close

#Region "Delete and Close Actions"

    ''' <summary>
    ''' Wrapper around DeleteTemplateInt with tracing and status. The Boolean result drives both the
    ''' trace text and the status message.
    ''' </summary>
    Public Shared Function DeleteTemplate(ByVal iTemplate As IWebTemplate, Optional ByVal iWithStatus As Boolean = True) As Boolean

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_DELETEING_WEB_TEMPLATE", "Deleting template '&1' ...", iTemplate.TechName))
        TraceLog("Deleting Template '" + iTemplate.TechName + "'...")


        DeleteTemplate = DeleteTemplateInt(iTemplate)
        If (DeleteTemplate = False) Then
            TraceLog("Deleting Template '" + iTemplate.TechName + "' failed")
        Else
            TraceLog("Deleting Template '" + iTemplate.TechName + "' OK")
        End If


        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            If (DeleteTemplate = False) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_TEMPLATE_COULD_NOT_BE_DELETED", "Template could not be deleted"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_TEMPLATE_DELETED", "Template was deleted."))
            End If

        End If

    End Function

    ''' <summary>
    ''' Same flow as DeleteTemplate with library texts. The deletion itself is the template
    ''' deletion, DeleteTemplateInt.
    ''' </summary>
    Private Shared Function DeleteLibrary(ByVal iLibrary As IWebTemplate, Optional ByVal iWithStatus As Boolean = True) As Boolean

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_DELETEING_LIBRARY", "Deleting library '&1' ...", iLibrary.TechName))
        TraceLog("Deleting Library '" + iLibrary.TechName + "'...")


        DeleteLibrary = DeleteTemplateInt(iLibrary)
        If (DeleteLibrary = False) Then
            TraceLog("Deleting Library '" + iLibrary.TechName + "' failed")
        Else
            TraceLog("Deleting Library '" + iLibrary.TechName + "' OK")
        End If


        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            If (DeleteLibrary = False) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_LIBRARY_COULD_NOT_BE_DELETED", "Library could not be deleted"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_LIBRARY_DELETED", "Library was deleted"))
            End If

        End If

    End Function

    Private Shared Function DeleteTemplateInt(ByVal iTemplate As IWebTemplate) As Boolean
        Dim lOsDeleteResult As BExOpenSaveServices.OSDeleteResult

        ' A Nothing template, or one that was never saved, returns False without contacting the
        ' server.
        If (iTemplate Is Nothing) Then Exit Function

        If (iTemplate.IsNew) Then Exit Function

        ' The template's own locks are released before the delete request, so its exclusive lock
        ' is gone when the server deletes it.
        ReleaseLocks(iTemplate)

        Dim ltitle As String = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_DELETE_TEMPLATE", "Delete Template")

        ' State.Busy marks the delete action. It is cleared by State.Free after the service call.
        State.Busy([Call].DeleteObj, "Delete Object")
        Try
            lOsDeleteResult = WADOSDialogues.IOpenSaveService.DeleteObject( _
                BExObjectType.Template _
                , iTemplate.TechName _
                , False _
                , False _
                , True _
                , Nothing _
                , ltitle)
        Catch ex As System.Exception
            Log.Trace.Exception(ex, "Open Save Services Failure. Breaking the Action.")
        End Try

        State.Free()

        If lOsDeleteResult.Deleted = True Then Return True

        ' After a failed delete, the template and its used items are locked again. This restores
        ' the state that ReleaseLocks undid, and the function then returns its default, False.
        SetLocks70(iTemplate)

    End Function

    ''' <summary>
    ''' A Nothing item is ignored. Otherwise both lock modes are released and the item is removed
    ''' from the item factory.
    ''' </summary>
    Public Shared Sub CloseWebLibItem(ByVal iWebLibItem As WebLibItem, Optional ByVal iWithStatus As Boolean = True)
        If (iWebLibItem Is Nothing) Then Exit Sub

        ReleaseLocks(iWebLibItem)
        WebLibItemFactory.RemoveWebLibItem(iWebLibItem)
    End Sub

    ''' <summary>
    ''' ReleaseLocks skips templates unknown to the backend, so unsaved templates are only closed.
    ''' </summary>
    Public Shared Sub CloseTemplate(ByVal iTemplate As IWebTemplate)
        ReleaseLocks(iTemplate)
        WebTemplateFactory.CloseTemplate(iTemplate)
    End Sub


#End Region ' Delete and Close Actions

#Region "New E030 Release Methods"

    ''' <summary>
    ''' Renderers report success without a server call. Other items release their shared ("S") lock
    ''' and return the dequeue result.
    ''' </summary>
    Public Shared Function ReleaseItemFromUsage(ByVal iItem As WebLibItem) As Boolean

        ReleaseItemFromUsage = True

        If (iItem.IsRenderer) Then Exit Function

        ReleaseItemFromUsage = DequeueItem(iItem, "S")

    End Function

    Private Shared Function UsedItems(ByVal iTemplate As IWebTemplate, ByVal iWithRenderers As Boolean) As Hashtable

        ' The hashtable's values are the used items' XML elements, which callers pass to
        ' WebLibItem.TechName.
        Return iTemplate.UsedItemsColl(iWithRenderers)

    End Function


#End Region 'New E030 Release Methods

    ''' <summary>
    ''' Derives the technical name by dropping a four-character extension and the folder prefix.
    ''' Example: "C:\t\ABC.htm" with folder "C:\t\" gives "C:\t\ABC" (8 characters), minus 5 for the
    ''' folder, so Right keeps 3 characters, "ABC". The text is set to the same value. The file name
    ''' must start with the folder path.
    ''' </summary>
    Public Sub GetTemplateInfoFromFileName(ByVal iFilename As String, ByRef eTechName As String, ByRef eText As String, ByVal iTemplateFilePath As String)

        Dim lname2 As String
        Dim llen As Integer

        lname2 = iFilename.Substring(0, iFilename.Length - 4)
        llen = iTemplateFilePath.Length
        eTechName = Right(lname2, Len(lname2) - llen)
        eText = eTechName

    End Sub

    ''' <summary>
    ''' Checks with the older template-get call whether a template or library exists. It returns
    ''' True and the first template row when the call succeeds with at least one row, otherwise
    ''' False with eRow set to Nothing. With iEnqueue True the request also asks for an exclusive
    ''' lock.
    ''' </summary>
    Private Shared Function CheckTemplateExists(ByVal iTechName As String, ByVal iAsLibrary As Boolean, ByRef eRow As RSZW_TEMPLATE, Optional ByVal iEnqueue As Boolean = False) As Boolean

        Dim lSubrc As Integer

        Dim lit_TMPL As RSZW_TEMPLATETable

        Dim lt_BLOBDATA As RSZW_BLOBDATATable
        Dim lt_BLOBINFO As RSZW_BLOBINFOTable
        Dim lt_ITEM As RSZW_ITEMTable
        Dim lt_ITEMATTR As RSZW_ITEMATTRTable
        Dim ltt_BLOBDATA As RSZW_BLOBDATATable
        Dim ltt_BLOBINFO As RSZW_BLOBINFOTable
        Dim et_TMPLINFO As RSZW_EPAR_TMPLGETTable
        Dim it_TMPLINFO As RSZW_IPAR_TMPLGETTable

        State.ServerCall("RZX2.RZX2_TEMPLATE_GET")
        CommunicationFactory.RZX2.RZX2_TEMPLATE_GET_CreateTables(it_TMPLINFO, lit_TMPL, lt_BLOBDATA, lt_BLOBINFO, _
                                     lt_ITEM, lt_ITEMATTR, ltt_BLOBDATA, ltt_BLOBINFO, et_TMPLINFO)

        State.Free()

        Dim ls_TMPLINFO_IPAR As RSZW_IPAR_TMPLGET

        If lSubrc = 0 Then

            ls_TMPLINFO_IPAR = CType(it_TMPLINFO.AddNew, RSZW_IPAR_TMPLGET)
            ls_TMPLINFO_IPAR.TMPLID = iTechName
            ls_TMPLINFO_IPAR.FILENAME = ""
            ls_TMPLINFO_IPAR.WITH_BLOBS = ""
            ' "X" asks for a library rather than a template. No file name and no blob data are
            ' requested.
            ls_TMPLINFO_IPAR.ITEMLIB = IIf(iAsLibrary, "X", "")

            If iEnqueue Then
                ls_TMPLINFO_IPAR.ENQUEUE_MODE = "X"
            Else
                ls_TMPLINFO_IPAR.ENQUEUE_MODE = " "
            End If

            Dim beText As String
            beText = String.Empty

            State.ServerCall("RZX2.RZX2_TEMPLATE_GET")
            CommunicationFactory.RZX2.RZX2_TEMPLATE_GET(lSubrc, beText, it_TMPLINFO, lit_TMPL, lt_BLOBDATA, lt_BLOBINFO, lt_ITEM, lt_ITEMATTR, ltt_BLOBDATA, ltt_BLOBINFO, et_TMPLINFO)
            State.Free()
            If lSubrc = 0 Then
                If Not lit_TMPL.Count = 0 Then
                    eRow = lit_TMPL(0)
                    Return True
                End If
            End If
        End If

        eRow = Nothing
        Return False

    End Function

    '''<summary> This is a simplifications of the open template selection for a new message architecture
    '''          This should be integrated with new OpenTemplate function later on
    '''</summary>
    Public Shared Function CheckTemplateChangeAuth(ByVal iTechName As String, ByRef eChangeAuth As Boolean, ByRef eDisplAuth As Boolean) As Boolean

        TraceLog("Checking authorization for Template '" + iTechName + "'...")
        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_CHECK_AUTHORIZATION_FOR_WEB_TEMPLATE", "Checking authorization for template '&1' ...", iTechName))

        Dim lSubrc As Integer
        Dim lMessagesExist As Boolean

        Dim lt_TMPLINFO_IPAR As RSZW_IPAR_TMPLGETTable
        Dim lit_TMPL As RSZW_TEMPLATETable
        Dim lt_BLOBDATA As RSZW_BLOBDATATable
        Dim lt_BLOBINFO As RSZW_BLOBINFOTable
        Dim lt_ITEM As RSZW_ITEMTable
        Dim lt_ITEMATTR As RSZW_ITEMATTRTable
        Dim ltt_BLOBDATA As RSZW_BLOBDATATable
        Dim ltt_BLOBINFO As RSZW_BLOBINFOTable
        Dim et_TMPLINFO As RSZW_EPAR_TMPLGETTable
        Dim ls_BTMPHEAD As RSDT_X_BTMPHEAD
        Dim lt_HEADTXT As RSDT_X_HEADTXTTable
        Dim lt_WEBTEMPL As RSZW_X_TEMPLATETEXTTable
        Dim txtClass As String
        Dim et_OBJGET As RSDT_EPAR_OBJGET
        Dim ltitle As String

        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_CHECK_TEMPLATE_AUTHORIZATION", "Check Template authorization")

        If lSubrc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubrc, ltitle, lMessagesExist)
            If lMessagesExist Then GoTo LabelExit
        End If

        If GlobalConst.IsTWIZOr3x Then
            Dim ls_TMPLINFO_IPAR As RSZW_IPAR_TMPLGET
            Dim itinfo As RSZW_EPAR_TMPLGET
            State.ServerCall("RZX2.RZX2_TEMPLATE_GET")
            CommunicationFactory.RZX2.RZX2_TEMPLATE_GET_CreateTables(lt_TMPLINFO_IPAR, lit_TMPL, lt_BLOBDATA, lt_BLOBINFO, _
                                         lt_ITEM, lt_ITEMATTR, ltt_BLOBDATA, ltt_BLOBINFO, et_TMPLINFO)
            ' One request row with CHECK_AUTH_ONLY "X" asks only for the authorization flags, not
            ' for the template data.
            ls_TMPLINFO_IPAR = CType(lt_TMPLINFO_IPAR.AddNew, RSZW_IPAR_TMPLGET)
            ls_TMPLINFO_IPAR.TMPLID = iTechName
            ls_TMPLINFO_IPAR.CHECK_AUTH_ONLY = "X"

            Dim beText As String
            beText = String.Empty

            CommunicationFactory.RZX2.RZX2_TEMPLATE_GET(lSubrc, beText, lt_TMPLINFO_IPAR _
                                                         , lit_TMPL, ltt_BLOBDATA, ltt_BLOBINFO _
                                                         , lt_ITEM, lt_ITEMATTR, ltt_BLOBDATA, ltt_BLOBINFO _
                                                         , et_TMPLINFO)
            State.Free()

            If lSubrc <> 0 Then
                CommunicationFactory.HandleSubRc(lSubrc, ltitle, lMessagesExist)
                If lMessagesExist Then GoTo LabelExit
            End If

            ' An empty result table counts as failure even when the return code is 0.
            If et_TMPLINFO.Count = 0 Then GoTo LabelExit

            itinfo = CType(et_TMPLINFO(0), RSZW_EPAR_TMPLGET)

            eChangeAuth = (itinfo.CHANGE_AUTH = "X")
            eDisplAuth = (itinfo.DISPL_AUTH = "X")

            TraceLog("Authorization checked: Change = " & eChangeAuth & "; Display = " & eDisplAuth)
        Else

            Dim lMESSAGE As String = ""

            Dim lBICS_PROV_T_MESSAGE As BICS_PROV_T_MESSAGE
            lBICS_PROV_T_MESSAGE = New BICS_PROV_T_MESSAGE


            State.ServerCall("RZX2.RZX2_BITM_GET")

            CommunicationFactory.RZX2.RZX2_BTMP_GET_CreateTables(lt_HEADTXT, lBICS_PROV_T_MESSAGE, lt_WEBTEMPL)

            Dim lt_BTMPHEAD_IPAR As RSDT_IPAR_OBJGET

            lt_BTMPHEAD_IPAR = New RSDT_IPAR_OBJGET
            lt_BTMPHEAD_IPAR.OBJID = iTechName
            ' CHECK_AUTH_ONLY "X" makes the fetch return the authorization flags in et_OBJGET.
            lt_BTMPHEAD_IPAR.CHECK_AUTH_ONLY = "X"

            Dim beText As String
            beText = String.Empty

            Try
                CommunicationFactory.RZX2.RZX2_BTMP_GET(lt_BTMPHEAD_IPAR, lMESSAGE, txtClass, lSubrc _
                                                    , ls_BTMPHEAD, et_OBJGET, lt_HEADTXT, lBICS_PROV_T_MESSAGE _
                                                    , lt_WEBTEMPL)
                WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubrc, txtClass, "RZX2_BTMP_GET")
            Catch ex As Exception
                lSubrc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubrc, "RZX2_BTMP_GET")
            End Try

            State.Free()

            If lSubrc <> 0 Then
                GoTo LabelExit
            End If

            ' Each flag is True only for the exact value "X".
            eChangeAuth = (et_OBJGET.CHANGE_AUTH = "X")
            eDisplAuth = (et_OBJGET.DISPL_AUTH = "X")

            TraceLog("Authorization checked: Change = " & eChangeAuth & "; Display = " & eDisplAuth)

        End If

        SetBusyState(False)
        Return True

' Shared exit for every failure branch: it stops the busy state and returns False.
LabelExit:
        SetBusyState(False)
        Return False


    End Function

    ''' <summary>
    ''' Wrapper around LoadRUWebItemInt that adds busy state, tracing and status. The enqueue mode
    ''' passes through unchanged.
    ''' </summary>
    Public Shared Function LoadWebLibItem(ByVal iTechName As String, ByVal iEnqueueMode As String, Optional ByVal iWithStatus As Boolean = True) As WebLibItem

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_LOADING_WEB_ITEM", "Loading item '&1' ...", iTechName))
        TraceLog("Loading Item '" + iTechName + "'...")

        LoadWebLibItem = LoadRUWebItemInt(iTechName, iEnqueueMode)

        If (LoadWebLibItem Is Nothing) Then
            TraceLog("Loading Item '" + iTechName + "' failed")
        Else
            TraceLog("Loading Item '" + iTechName + "' OK")
        End If


        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            If (LoadWebLibItem Is Nothing) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_ITEM_ITEM_COULD_NOT_BE_LOADED", "Item could not be loaded"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_ITEM_LOADED", "Item was loaded"))
            End If

        End If


    End Function

    ''' <summary>
    ''' Fetches a reusable item's source and header, builds a WebLibItem from them, runs the version
    ''' update on the item's owning document, extracts large data and sets lock and text state. It
    ''' returns Nothing when the fetch fails or when the fallback reparse fails.
    ''' </summary>
    Private Shared Function LoadRUWebItemInt(ByVal iTechName As String, ByVal iEnqueueMode As String) As WebLibItem

        Dim lBITMSource As String
        Dim lStatus As String
        Dim lBTMPHEAD As RSDT_X_BITMHEAD
        Dim lEPAR_OBJGET As RSDT_EPAR_OBJGET
        Dim lHEADTXT As RSDT_X_HEADTXTTable
        Dim lWEBTEMPL As RSZW_X_TEMPLATETEXTTable
        Dim lMessagesExist As Boolean
        Dim lSubRc As Integer

        Dim lBICS_PROV_T_MESSAGE As BICS_PROV_T_MESSAGE
        lBICS_PROV_T_MESSAGE = New BICS_PROV_T_MESSAGE

        Dim ltitle As String

        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_LOAD_WEB_ITEM", "Load Item")

        State.ServerCall("RZX2.RZX2_BITM_GET")
        CommunicationFactory.RZX2.RZX2_BITM_GET_CreateTables(lHEADTXT, lBICS_PROV_T_MESSAGE, lWEBTEMPL)
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessagesExist)
            State.Free()
            If lMessagesExist Then Exit Function
        End If

        Dim lt_OBJGET As RSDT_IPAR_OBJGET

        lt_OBJGET = New RSDT_IPAR_OBJGET
        lt_OBJGET.OBJID = iTechName
        ' The enqueue mode decides the lock. "E" or "X" marks the item as locked below, while "S"
        ' and blank do not.
        lt_OBJGET.ENQUEUE_MODE = iEnqueueMode

        Try
            CommunicationFactory.RZX2.RZX2_BITM_GET(lt_OBJGET, lBITMSource, lStatus, lSubRc, _
                                   lBTMPHEAD, lEPAR_OBJGET, lHEADTXT, lBICS_PROV_T_MESSAGE, lWEBTEMPL)

            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, lStatus, "RZX2_BTMP_GET")
        Catch ex As Exception
            lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RZX2_BTMP_GET")
        End Try

        ' A failed fetch frees the call state and returns Nothing before any item is created.
        If lSubRc <> 0 Then
            State.Free()
            Exit Function
        End If

        State.Free()

        Dim lloadedWebItem As WebLibItem

        ' The item factory builds the item from the header and source. Its node's owner document
        ' is the document that the update transformation and the large-data extraction work on.
        lloadedWebItem = WebLibItemFactory.NewLibItemFromString(Nothing, lBTMPHEAD, lBITMSource)

        Dim lUpdateTransformationOK As Boolean
        Dim ldoc As BExXMLDoc
        ldoc = CType(lloadedWebItem.pNode.OwnerDocument, BExXMLDoc)
        lUpdateTransformationOK = PerformUpdateTransformationsIfNecessary(ldoc, lBTMPHEAD.VERSION)

        ' When the update fails, the raw item source is loaded back into the same document.
        If Not lUpdateTransformationOK Then
            Log.Trace.Fail("Update Failed. Original Web Template Source will be loaded.")
            Try
                ldoc.LoadXml(lBITMSource)
            Catch
                Log.Trace.Fail("Exception on Load Template XML from Backend. Exit")
                Return Nothing
            End Try
        End If

        'Extract Large Data
        WADsLargeData.extractLargeData(ldoc)

        ' IsLocked is True only for enqueue mode "E" or "X".
        lloadedWebItem.IsLocked = ((iEnqueueMode = "E") Or (iEnqueueMode = "X"))
        lloadedWebItem.SetTextFromR3Table(lHEADTXT, lWEBTEMPL)

        If (lloadedWebItem Is Nothing) Then Exit Function

        lloadedWebItem.IsNew = False
        lloadedWebItem.IsModified = False

        Return lloadedWebItem

    End Function

#End Region 'BackEnd Actions on Objects

#Region "Download and Upload"


    ''' <summary>
    ''' Wrapper around DownloadTemplateInt that adds busy state, tracing and status. The result is
    ''' True once the fetch succeeded.
    ''' </summary>
    Public Shared Function DownloadTemplate(ByVal iTechName As String, ByVal iFilename As String, Optional ByVal iWithStatus As Boolean = True, Optional ByVal iAsCopy As Boolean = False) As Boolean

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_DOWNLOADING_WEB_TEMPLATE", "Downloading Template '&1' ...", iTechName))
        TraceLog("Loading Template '" + iTechName + "'...")

        DownloadTemplate = DownloadTemplateInt(iTechName, iFilename, iAsCopy)

        If (DownloadTemplate = False) Then
            TraceLog("Downloading Template '" + iTechName + "' failed")
        Else
            TraceLog("Downloading Template '" + iTechName + "' OK")
        End If

        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            If (DownloadTemplate = False) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_TEMPLATE_COULD_NOT_BE_DOWNLOADED", "Template could not be downloaded"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_WEB_TEMPLATE_DOWNLOADED", "Template was downloaded."))
            End If

        End If

    End Function

    ''' <summary>
    ''' Fetches a template's source without a lock, applies the same namespace rewrite and entity
    ''' decoding as loading, and writes the result to iFilename. It returns False on non-70 systems
    ''' or a failed fetch, and otherwise True, whether or not a file was written.
    ''' </summary>
    Private Shared Function DownloadTemplateInt(ByVal iTechName As String, ByVal iFilename As String, Optional ByVal iAsCopy As Boolean = False) As Boolean

        Dim lSubrc As Integer
        Dim lMessagesExist As Boolean

        Dim lt_OBJGET As RSDT_IPAR_OBJGET
        Dim lt_BTMPHEAD As RSDT_X_BTMPHEAD
        Dim lEPAR_OBJGET As RSDT_EPAR_OBJGET
        Dim lt_HEADTXT As RSDT_X_HEADTXTTable
        Dim lt_WEBTEMPL As RSZW_X_TEMPLATETEXTTable
        Dim lTemplateSource As String
        Dim txtClass As String
        Dim ltitle As String

        If Not GlobalConst.TrueWAD70 Then
            Message.MsgBox("Download not supported < 70/TWIZ")
            Return False
        End If

        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_LOAD_WEB_TEMPLATE", "Load Template")
        Dim lBICS_PROV_T_MESSAGE As BICS_PROV_T_MESSAGE = New BICS_PROV_T_MESSAGE


        State.ServerCall("RZX2.RZX2_BTMP_GET")

        CommunicationFactory.RZX2.RZX2_BTMP_GET_CreateTables(lt_HEADTXT, lBICS_PROV_T_MESSAGE, lt_WEBTEMPL)
        If lSubrc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubrc, ltitle, lMessagesExist)
            If lMessagesExist Then
                State.Free()
                Return False
            End If
        End If


        lt_OBJGET = New RSDT_IPAR_OBJGET
        lt_OBJGET.OBJID = iTechName
        lt_OBJGET.ENQUEUE_MODE = " "
        ' AS_COPY "X" only when downloading as a copy.
        lt_OBJGET.AS_COPY = IIf(iAsCopy, "X", "")

        Dim eownertext As String
        eownertext = String.Empty
        Try
            CommunicationFactory.RZX2.RZX2_BTMP_GET(lt_OBJGET, lTemplateSource, txtClass, lSubrc _
                                                    , lt_BTMPHEAD, lEPAR_OBJGET, lt_HEADTXT, lBICS_PROV_T_MESSAGE _
                                                    , lt_WEBTEMPL)
            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubrc, txtClass, "RZX2_BTMP_GET")
        Catch ex As Exception
            lSubrc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubrc, "RZX2_BTMP_GET")
        End Try
        State.Free()

        If lSubrc <> 0 Then
            Return False
        End If

        Dim lTemplate As IWebTemplate

        lTemplateSource = lTemplateSource.Replace("""http://bi.sap.com/bi/apollo""", """http://xml.sap.com/2005/01/bi/wad/bisp""")
        lTemplateSource = WADHTMLEntities.StringUCEntityDecodeIfNecessary(lTemplateSource)

        ' A registered template is built from the header only to hold the server's texts, and it
        ' is closed again before returning.
        lTemplate = CreateTemplateFromRow(lt_BTMPHEAD, lt_HEADTXT, lt_WEBTEMPL)

        'Load the template texts array, because it is used
        'when loading from file
        lTemplate.SetTemplateTextsFromR3Table(lt_WEBTEMPL)

        ' An empty source writes no file. A write failure shows a message box and the function
        ' still returns True.
        If Not lTemplateSource = String.Empty Then

            Try
                BExFileServices.StringToFileFN( _
                                        iFilename _
                                        , lTemplateSource _
                                        )
            Catch
                Message.MsgBox("Failed to write Template " + iTechName + "to File " + iFilename)
            End Try

        End If
        ' The template was only built to read the server's texts: it is not left open.
        WebTemplateFactory.CloseTemplate(lTemplate)
        Return True

    End Function

    ''' <summary>
    ''' Creates a new template named after the file and fills it from the file's content. When the
    ''' name already exists on the backend, it checks that the name is not a library and takes the
    ''' backend text. It returns the template marked modified, or Nothing after closing it when the
    ''' name belongs to a library or the file does not load as XML.
    ''' </summary>
    Private Shared Function ImportTemplateInt(ByVal iFilename As String _
                                            , ByVal iTechName As String _
                                            , ByVal iTemplateFactory As IWebTemplateFactory) As IWebTemplate

        Dim ltitle As String
        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_IMPORT_WEB_TEMPLATE", "Import Template")

        ' An empty technical name falls back to the file name, which then drives the name
        ' derivation and the backend lookup.
        If iTechName = String.Empty Then
            iTechName = iFilename
        End If

        Dim lNewTemplate As IWebTemplate

        Dim els_TMPLINFO As RSZW_TEMPLATE

        ' get template info without template data

        Dim beText As String
        ' The new name is the text before the first dot of ExtractFile's result, upper-cased and
        ' cleansed. If that result is "my.htm", the name becomes "MY" before cleansing.
        beText = BExFileServices.ExtractFile(iTechName)
        beText = beText.Split(CChar("."))(0)
        beText = beText.ToUpper()
        beText = BExBCRestriction.CleanseStr(beText)

        ' A name already used by an open template is blanked, so the new template does not take an
        ' open template's name.
        If Not WebTemplateFactory.FindTemplateByTechName(beText) Is Nothing Then
            beText = ""
        End If

        lNewTemplate = iTemplateFactory.CreateNewTemplate(False, beText)

        Dim lGotRow As Boolean
        lGotRow = False

        If Not iTechName = String.Empty Then

            If CommunicationFactory.Connected Then

                ' The backend lookup uses iTechName, not the derived name, and asks for an
                ' exclusive lock (iEnqueue True).
                If CheckTemplateExists(iTechName, False, els_TMPLINFO, True) Then

                    If (els_TMPLINFO.ITEMLIB = "X") Then
                        Message.MsgBox(WADR3Text.R3Text("ID_DLG_PUB_MSG_LIBRARY_WITH_NAME_ALREADY_EXISTS", "A library with the name '&1' already exists.", iTechName), MsgBoxStyle.Information, ltitle)
                        WebTemplateFactory.CloseTemplate(lNewTemplate)
                        Return Nothing
                    End If

                    lGotRow = True
                    SetTemplateTechinfofromRow(lNewTemplate, False, els_TMPLINFO)

                End If

            End If

        End If

        ' Without a backend row the template counts as new, so a later save sends IS_NEW "X".
        If Not lGotRow Then
            lNewTemplate.IsNew = True
        End If

        ' Only the result 2, meaning both document text and XML were set, counts as success. The
        ' third argument stores the original 3.x text only when the application prefix is "TWIZ".
        If SetXMLHTMLFromFile(lNewTemplate, iFilename, BExTrace.APPPrefix = "TWIZ") = 2 Then

            ' Extract Large Data from Imported Template

            WADsLargeData.extractLargeData(CType(lNewTemplate, WebTemplate).XML)

            ' Marks the template as coming from a file and as modified, so it is treated as
            ' unsaved work.
            lNewTemplate.SrcFile = True
            lNewTemplate.IsModified = True
            Return lNewTemplate

        End If
        WebTemplateFactory.CloseTemplate(lNewTemplate)
        Return Nothing

    End Function


#End Region 'Download Upload

#Region "Deployment and Backend Actions (Start Functions)"

    ''' <summary>
    ''' Asks RSWAD_TEMPLATE_SERVICES for the launch URL of a template with action GET_LAUNCH_URL and
    ''' returns eParam. A nonzero return code returns Nothing. DeployTemplate compares the result
    ''' with String.Empty, and in Visual Basic Nothing equals "", so that check also catches
    ''' failures.
    ''' </summary>
    Private Shared Function DeployTemplateInt(ByVal iTechName As String) As String
        Dim lClass As String
        Dim lMessage As String
        Dim lSubRc As Integer
        Dim lBICS_PROV_T_MESSAGE As RSWAD.BICS_PROV_T_MESSAGE
        Dim lAction As String
        Dim lStatus As String

        Dim lTechName As String = iTechName
        lSubRc = 0
        lStatus = " "
        lAction = TEMPLATE_SERVICES_ACTION.cACTION_GET_LAUNCH_URL
        Dim lParam As String
        Dim eUrl As String = ""
        lMessage = ""
        lBICS_PROV_T_MESSAGE = New RSWAD.BICS_PROV_T_MESSAGE
        lParam = " "

        State.ServerCall("RSWAD.RSWAD_TEMPLATE_SERVICES")
        Dim eParam As String
        Try
            CommunicationFactory.RSWAD.RSWAD_TEMPLATE_SERVICES(lAction, lStatus, eUrl, _
            lParam, lTechName, lClass, lMessage, lSubRc, eParam, lBICS_PROV_T_MESSAGE)

            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, lClass, "RSWAD_TEMPLATE_SERVICES")
        Catch ex As Exception
            lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RSWAD_TEMPLATE_SERVICES")
        End Try
        State.Free()
        If lSubRc <> 0 Then Return Nothing

        Return eParam

    End Function

    ''' <summary>
    ''' Starts a backend tool with the given action and an empty technical name. The assertion
    ''' allows only the modeler and wizard actions. The result is True exactly when the return code
    ''' is 0.
    ''' </summary>
    Private Shared Function BackendActionInt(ByVal iAction As String) As Boolean

        Dim lClass As String
        Dim lMessage As String
        Dim lSubRc As Integer
        Dim lBICS_PROV_T_MESSAGE As RSWAD.BICS_PROV_T_MESSAGE
        Dim lStatus As String

        Dim lTechName As String = ""
        lSubRc = 0
        lStatus = " "
        Log.Trace.Assert((iAction = TEMPLATE_SERVICES_ACTION.cACTION_START_MODELER) OrElse (iAction = TEMPLATE_SERVICES_ACTION.cACTION_START_WIZARD), "No information provided")
        Dim eParam As String
        Dim lParam As String = ""
        lMessage = ""
        lBICS_PROV_T_MESSAGE = New RSWAD.BICS_PROV_T_MESSAGE
        eParam = " "

        State.ServerCall("RSWAD.RSWAD_TEMPLATE_SERVICES")
        Dim lResult As String
        Try
            CommunicationFactory.RSWAD.RSWAD_TEMPLATE_SERVICES(iAction, lStatus, lParam, _
            eParam, lTechName, lMessage, lClass, lSubRc, lResult, lBICS_PROV_T_MESSAGE)

            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, lClass, "RSWAD_TEMPLATE_SERVICES")
        Catch ex As Exception
            lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RSWAD_TEMPLATE_SERVICES")
        End Try
        State.Free()
        If lSubRc <> 0 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Returns the launch URL, or Nothing on failure. With status, the URL is shown in the OK
    ''' message.
    ''' </summary>
    Public Shared Function DeployTemplate(ByVal iTechname As String, Optional ByVal iWithStatus As Boolean = True) As String

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_DEPLOYING_TEMPLATE", "Deploying Template to Server '&1' ...", iTechname))

        DeployTemplate = DeployTemplateInt(iTechname)

        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            If (DeployTemplate = String.Empty) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.WADText("762", "Template URL for Template &1 could not be generated", iTechname))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.WADText("761", "Template URL was determined as &1", DeployTemplate))
            End If

        End If

    End Function

    ''' <summary>
    ''' The busy text and both status texts name the planning tool, whatever action is passed.
    ''' </summary>
    Public Shared Function BackendAction(ByVal iAction As String, Optional ByVal iWithStatus As Boolean = True) As Boolean

        SetBusyState(True, WADR3Text.WADText("760", "Starting Planning Tool ..."))

        BackendAction = BackendActionInt(iAction)

        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            If (BackendAction = False) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("764", "Planning Tool could not be started"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("765", "Planning tool started in external browser window"))
            End If

        End If

    End Function


    ''' <summary>
    ''' Sends template source with action CONVERT_RTFM_BASE64 and returns the converted HTML from
    ''' eHTMLSource. A nonzero return code, including one from an exception, returns "".
    ''' </summary>
    Private Shared Function RTFMConvertSourceInt(ByVal iSource As String) As String

        Dim lMessage As String
        Dim eHTMLSource As String
        Dim lSubRc As Integer = 0
        Dim lBICS_PROV_T_MESSAGE As RSWAD.BICS_PROV_T_MESSAGE
        Dim lAction As String

        Dim lStatus As String = " "
        Dim eParam As String = ""
        lAction = TEMPLATE_SERVICES_ACTION.cACTION_CONVERT_RTFM_BASE64
        Dim Param As String
        Dim lParam As String = iSource
        eHTMLSource = ""
        lBICS_PROV_T_MESSAGE = New RSWAD.BICS_PROV_T_MESSAGE
        Param = ""

        State.ServerCall("RSWAD.RSWAD_TEMPLATE_SERVICES")
        Dim ms As String
        Try
            CommunicationFactory.RSWAD.RSWAD_TEMPLATE_SERVICES(lAction, lStatus, lParam, _
            Param, eParam, lMessage, eHTMLSource, lSubRc, ms, lBICS_PROV_T_MESSAGE)
            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, lMessage, "RSWAD_TEMPLATE_SERVICES")
        Catch ex As Exception
            lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RSWAD_TEMPLATE_SERVICES")
            Log.Debug.Exception("JSP-Conversion: ", ex)
        End Try

        State.Free()

        If lSubRc <> 0 Then eHTMLSource = ""
        Return eHTMLSource

    End Function

    ''' <summary>
    ''' Returns the converted HTML when iWithStatus is False or on success. With status and an empty
    ''' result, the error message is shown and the empty value assigned earlier is returned.
    ''' </summary>
    Public Shared Function RTFMConvertSource(ByVal iTechname As String, ByVal iTemplateSource As String, Optional ByVal iWithStatus As Boolean = True) As String

        SetBusyState(True, WADR3Text.WADText("003", "Convert Template '&1' to JSP ...", iTechname))

        RTFMConvertSource = RTFMConvertSourceInt(iTemplateSource)

        If Not iWithStatus Then

            SetBusyState(False, "")
            Return RTFMConvertSource

        Else

            If (RTFMConvertSource = String.Empty) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.WADText("483", "Runtime Format Preview Failed"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.WADText("484", "Runtime Format is displayed in separte window."))
                Return RTFMConvertSource
            End If

        End If

    End Function


#End Region 'Deployment Methodes and Backend Actions

#Region "Backend Actions with messages on _documents"


#Region "Validate on Backend"

    ''' <summary>
    ''' Validates the template's current best XML on the server (category BTMP_VALIDATE), then
    ''' validates its planning-function commands, and collects all messages in one document. It
    ''' returns True when that document has content and was accepted as the validation errors,
    ''' otherwise False.
    ''' </summary>
    Public Shared Function ValidateTemplateOnServer(ByVal iTemplate As WebTemplate) As Boolean

        Dim leDoc As String
        ' no error message variable means display it as message
        Dim lresMessages As String = ""

        ' A Nothing template or a missing connection returns False without a server call.
        If (iTemplate Is Nothing) OrElse _
           Not CommunicationFactory.Connected Then Exit Function

        Dim leSUBRC As Integer
        Dim lCategory As String = "BTMP_VALIDATE"
        Dim liAlignDoubleToFloat As String = ""
        Dim lsMESSAGE As String = iTemplate.CurrentBestXML.ToIndentString

        Dim liSourceDoc As String = ""
        Dim eExtParameter As String = ""

        Dim liTemplateName As String = iTemplate.TechName
        Dim liCouldContainLargeData As String

        ' The indented XML is base64-encoded when EncodeXMLBase64IfRequired decides it must be,
        ' and that form is what the service receives.
        liCouldContainLargeData = WADHTMLEntities.EncodeXMLBase64IfRequired(lsMESSAGE)

        Dim lresDoc As New BExXMLDoc()
        Dim lBICS_PROV_T_MESSAGE As RSWAD.BICS_PROV_T_MESSAGE
        lBICS_PROV_T_MESSAGE = New RSWAD.BICS_PROV_T_MESSAGE
        Dim leClass As String
        leClass = ""

        State.ServerCall("Validation")

        Try
            CommunicationFactory.RSWAD.RSWAD_WEBPUB_CALL_SERVICE( _
                lCategory, liAlignDoubleToFloat, liSourceDoc, eExtParameter, liCouldContainLargeData, _
                liTemplateName, leClass, leDoc, lresMessages, leSUBRC, lBICS_PROV_T_MESSAGE)
            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, leSUBRC, leClass, "RSWAD_WEBPUB_CALL_SERVICE")
        Catch ex As Exception
            leSUBRC = WADRFCMessageDisplay.ProcessRFCException(ex, leSUBRC, "RSWAD_WEBPUB_CALL_SERVICE")
            Log.Debug.Exception("JSP-Conversion: ", ex)
        End Try
        State.Free()
        ' On failure a synthetic message of type "A" (class RSWADPREXEC, number 002, with the
        ' function name and return code) is added. Earlier validation errors are cleared before
        ' the new ones are set below.
        If (leSUBRC <> 0) Then
            Log.Debug.Fail("RSWAD_WEBPUB_CALL_SERVICE:V:Validate on Server returned e_subrc=" & leSUBRC)
            Log.Push(Log.Level.ERR, lsMESSAGE)
            ' enter RFM Error Message
            WADsMessages.AddMessage(lresDoc, New WADsMessages.XMLMsg( _
            "A" _
            , "RSWADPREXEC" _
            , "002" _
            , New String() {"RSWAD_WEBPUB_CALL_SERVICE:V", leSUBRC.ToString} _
            ))
            lresMessages = ""

            leDoc = ""
            iTemplate.SetValidationErrors(Nothing) ' clear previous, if any
        Else
            ' On success the returned message XML is decoded from base64 if needed and its
            ' messages are added to lresDoc.
            leDoc = WADHTMLEntities.decodeXMLBase64IfRequired(leDoc)

            WADsMessages.AddMessages(lresDoc, leDoc)
        End If
        ' Planning-function validation adds its messages to the same document, so server and
        ' planning-function messages appear together.
        WADsABAPStackPreexecutionServices.Validate(iTemplate, lresDoc)
        If Not lresDoc Is Nothing Then
            ' An empty document has an empty OuterXml, so the template's validation errors are
            ' only replaced when there is something to show.
            If Not lresDoc.OuterXml = "" Then
                Try
                    iTemplate.SetValidationErrors(lresDoc)
                    ValidateTemplateOnServer = True
                Catch
                    Log.Debug.Assert(False, "Unable to Set Validation Errors ")
                    iTemplate.SetValidationErrors(Nothing)
                    ValidateTemplateOnServer = False
                End Try
            End If
        End If


    End Function

#End Region 'Validate on Backend

#Region "Backend Actions on Documents (Align Texts) (Check URL)"

#Region "Backend Action : Align Texts on Server"

    ''' <summary>
    ''' Sends the template XML to the server for text alignment (category BTMP_ALIGNTEXTS), replaces
    ''' the template XML with the returned document on success, then aligns the texts of
    ''' planning-function commands. Messages from both are set as validation errors. It returns
    ''' False when the registry switch disables alignment, on a Nothing template or with no
    ''' connection.
    ''' </summary>
    Public Shared Function AlignTextsofTemplateOnServer(ByVal cTemplate As WebTemplate) As Boolean

        ' registry switch to disable the align texts when called within Template check message
        If BExRegistryServices.RegistryGetBool("WAD", "DISABLE_ALIGNTEXT", False) Then Return False

        Dim leMESSAGE As String
        Dim lresMessages As String = ""

        If (cTemplate Is Nothing) OrElse _
           Not CommunicationFactory.Connected Then Exit Function

        Dim leSUBRC As Integer

        ' CALL service "validate template xml on Server " services for now use as msg and exit only
        Dim lCategory As String = "BTMP_ALIGNTEXTS"
        Dim liAlignDoubleToFloat As String = ""

        Log.Trace.Assert(cTemplate.TemplateState.XMLValid, "Error: Attempt to Align Texts on Invalid XML Template ")

        ' Uses XML rather than CurrentBestXML, which is why the assertion above requires valid
        ' XML.
        Dim lsMessage As String = cTemplate.XML.ToIndentString

        Dim liSourceDoc As String = ""
        Dim eExtParameter As String = ""
        Dim liTemplateName As String = cTemplate.TechName
        Dim liCouldContainLargeData As String

        liCouldContainLargeData = WADHTMLEntities.EncodeXMLBase64IfRequired(lsMessage)
        Dim lresDoc As BExXMLDoc
        lresDoc = New BExXMLDoc()
        Dim lBICS_PROV_T_MESSAGE As RSWAD.BICS_PROV_T_MESSAGE
        lBICS_PROV_T_MESSAGE = New RSWAD.BICS_PROV_T_MESSAGE
        Dim leClass As String = ""

        State.ServerCall("RSWAD.RSWAD_WEBPUB_CALL_SERVICE")
        Try
            CommunicationFactory.RSWAD.RSWAD_WEBPUB_CALL_SERVICE( _
                      lCategory, liAlignDoubleToFloat, liSourceDoc, eExtParameter, liCouldContainLargeData, liTemplateName, leClass, leMESSAGE, lresMessages, leSUBRC, lBICS_PROV_T_MESSAGE)
            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, leSUBRC, leClass, "RSWAD_WEBPUB_CALL_SERVICE")
        Catch ex As Exception
            leSUBRC = WADRFCMessageDisplay.ProcessRFCException(ex, leSUBRC, "RSWAD_WEBPUB_CALL_SERVICE")
        End Try

        State.Free()
        If (leSUBRC <> 0) Then
            Log.Debug.Assert(BExTrace.TrcApp.TraceVerbose, "RSWAD_WEBPUB_CALL_SERVICE:V:Validate on Server returned e_subrc=" & leSUBRC)
            WriteLineADMIN("Severe error in call of RSWAD_WEBPUB_CALL_SERVICE e_subrc=", leSUBRC.ToString, leMESSAGE)
            Log.Push(Log.Level.ERR, lsMessage)
            ' enter RFM Error Message
            WADsMessages.AddMessage(lresDoc, New WADsMessages.XMLMsg( _
            "A" _
            , "RSWADPREXEC" _
            , "002" _
            , New String() {"RSWAD_WEBPUB_CALL_SERVICE:V", leSUBRC.ToString} _
            ))

            ' Only return code 99 clears the previous validation errors and the server message
            ' text.
            If leSUBRC = 99 Then
                lresMessages = ""

                cTemplate.SetValidationErrors(Nothing) ' clear previous, if any
                leMESSAGE = ""


            End If
        Else
            lresMessages = WADHTMLEntities.decodeXMLBase64IfRequired(lresMessages)

            If lresMessages <> String.Empty Then
                ' The prefix test is case-insensitive, so "UTF-8" also matches. The Substring then
                ' drops the first 38 characters, the length of the declaration as written with
                ' "UTF-8".
                If lresMessages.ToLower.StartsWith("<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "utf-8" + Chr(34) + "?>") Then
                    lresMessages = lresMessages.Substring("<?xml version=""1.0"" encoding=""UTF-8""?>".Length)
                End If

                ' we are forcibly changing the content of the schema and putting in a new schema.

                cTemplate.SetXMLFromStringDirect(lresMessages)
            End If

        End If
        ' The message text is decoded and added on both the success and the failure path. After
        ' code 99 it is empty.
        leMESSAGE = WADHTMLEntities.decodeXMLBase64IfRequired(leMESSAGE)

        WADsMessages.AddMessages(lresDoc, leMESSAGE)


        WADsABAPStackPreexecutionServices.AlignTexts(cTemplate, lresDoc)
        If Not lresDoc Is Nothing Then
            If Not lresDoc.OuterXml = "" Then
                Try
                    cTemplate.SetValidationErrors(lresDoc)
                    AlignTextsofTemplateOnServer = True
                Catch
                    Log.Debug.Assert(False, "Unable to Set Validation Errors ")
                    cTemplate.SetValidationErrors(Nothing)
                    AlignTextsofTemplateOnServer = False
                End Try
            End If
        End If

    End Function

#End Region ' Backend Action : Align Texts on Server


#End Region 'Backend Actions on Documents

#Region "Template Creation and Content"

    ''' <summary>
    ''' Builds and registers a WebTemplate from a backend header row, with the id as technical name,
    ''' the long text, owner, decimal timestamp as text, last changer and both text tables. It is
    ''' marked not new.
    ''' </summary>
    Friend Shared Function CreateTemplateFromRow(ByVal iRow As RSDT_X_BTMPHEAD, ByVal itHeadtxt As RSDT_X_HEADTXTTable, ByVal itText As RSZW_X_TEMPLATETEXTTable) As WebTemplate

        Dim lLastChangedBy As String
        Dim lTimestamp As Decimal
        Dim lOwner As String
        Dim lTechName As String = iRow.OBJID
        Dim lTemplate As WebTemplate
        Dim lText As String = iRow.TXTLG

        lOwner = iRow.OWNER
        lTimestamp = iRow.TIMESTMP
        lLastChangedBy = iRow.TSTPNM

        lTemplate = CType(WebTemplateFactory.DefInstance.CreateNewTemplate(False, lTechName, lText), WebTemplate)
        lTemplate.Owner = lOwner
        lTemplate.LastChangedOn = lTimestamp.ToString()
        lTemplate.LastChangedBy = lLastChangedBy
        lTemplate.SetTemplateHeadTextsFromR3Table(itHeadtxt)
        lTemplate.SetTemplateTextsFromR3Table(itText)
        lTemplate.IsNew = False

        Return lTemplate

    End Function

    ''' <summary>
    ''' Applies only the text of an old-style template row to the template. The assertions expect
    ''' the row to belong to the same technical name and not to be a library.
    ''' </summary>
    Friend Shared Sub SetTemplateTechinfofromRow(ByRef iTemplate As IWebTemplate, ByVal iIsNew As Boolean, ByVal iRow As RSZW_TEMPLATE)

        Log.Debug.Assert(iRow.TMPLID = iTemplate.TechName, "No information provided")
        Log.Trace.Assert(Not (iRow.ITEMLIB = "X"), "No information provided")

        Dim lTechName As String = iRow.TMPLID
        Dim lText As String = iRow.TEXT

        iTemplate.TxtLG = lText

    End Sub

    ''' <summary>
    ''' Loads template content from iTmplStr when it is not empty, otherwise from the file. It
    ''' returns SetXMLHTMLFromString's result: 0 when the file cannot be read, 1 when only the
    ''' document text was set, and 2 when the XML was set too.
    ''' </summary>
    Private Shared Function SetXMLHTMLFromFile(ByVal iTemplate As IWebTemplate, ByVal iFullFilename As String, ByVal iSetAs3xDocument As Boolean, Optional ByVal iTmplStr As String = "") As Integer

        Dim lReader As System.IO.StreamReader

        Log.Debug.Assert(Not iTemplate Is Nothing, "No information provided")
        If iTemplate Is Nothing Then
            Return 0
        End If

        Dim lText As String

        If iTmplStr <> String.Empty Then
            lText = iTmplStr
        Else
            Try
                lReader = New System.IO.StreamReader(iFullFilename)
                lText = lReader.ReadToEnd()
                ' The reader is closed right after ReadToEnd. On a read error the catch returns 0.
                lReader.Close()
            Catch ex As Exception
                Log.Debug.Exception("$ Attempt to Read " + iFullFilename + " failed", ex)
                Return 0
            End Try
        End If

        ' The fourth argument is False, so the template's parameter tree is not resolved here.
        Return SetXMLHTMLFromString(iTemplate, lText, iSetAs3xDocument, False)

    End Function

    ''' <summary>
    ''' Sets the template's document text, optionally its original 3.x text, and then its XML. It
    ''' returns 0 when the text cannot be set, 1 when only the text was set or the XML attempt
    ''' failed, and 2 when TrySetXML accepted the string, which also marks the XML as valid.
    ''' </summary>
    Private Shared Function SetXMLHTMLFromString(ByVal iTemplate As IWebTemplate, ByVal iString As String, ByVal iSet3xString As Boolean, Optional ByVal iNowResolveTnTParameterTree As Boolean = False) As Integer

        Dim lResult As Integer = 0

        Log.Debug.Assert(Not iTemplate Is Nothing, "No information provided")
        If iTemplate Is Nothing Then
            Return 0
        End If

        Try
            iTemplate.SetDocumentText(iString)
            lResult = lResult + 1
        Catch ex As Exception
            Message.[Error](WADR3Text.WADText("X20", "Web Template Loading Failed"), WADR3Text.WADText("X19", "The string could not be loaded as a valid Web Template. Following exception occured: &1", ex.Message))
            Return 0
        End Try

        ' The original 3.x text is kept only when the caller asks for it. The TWIZ import is one
        ' such caller.
        If iSet3xString Then
            iTemplate.Orig3XDocumentText = iString
        End If

        Try
            If iTemplate.TrySetXML(iString, True) Then
                iTemplate.TemplateState.XMLValid = True
                Return lResult + 1
            End If
        Catch ex As Exception
            Message.[Error](WADR3Text.WADText("X20", "Web Template Loading Failed"), WADR3Text.WADText("X19", "The string could not be loaded as a valid Web Template. Following exception occured: &1", ex.Message))
            Return 1
        End Try

        Return lResult

    End Function

    ''' <summary>
    ''' Same counting as SetXMLHTMLFromString, but the XML comes from a ready document through
    ''' TrySetXMLFromDocument. Failures here are logged or ignored rather than shown to the user.
    ''' </summary>
    Private Shared Function SetXMLHTMLFromDocument(ByVal iTemplate As IWebTemplate, ByVal iDocument As BExXMLDoc, ByVal iSet3xString As Boolean) As Integer

        Dim lResult As Integer = 0

        Log.Debug.Assert(Not iTemplate Is Nothing, "No information provided")
        If iTemplate Is Nothing Then
            Return 0
        End If

        Try
            iTemplate.SetDocumentText(iDocument.OuterXml)
            lResult = lResult + 1
        Catch ex As Exception
            Return 0
        End Try

        If iSet3xString Then
            iTemplate.Orig3XDocumentText = iDocument.OuterXml
        End If

        Try
            If iTemplate.TrySetXMLFromDocument(iDocument, True) Then
                iTemplate.TemplateState.XMLValid = True
                Return lResult + 1
            End If
        Catch ex As Exception
            Log.Debug.Exception("$Load of String as Template=" + iTemplate.TechName + " xml string failed ", ex)
        End Try

        Return lResult

    End Function

    ''' <summary>
    ''' Folder plus technical name plus ".htm", so the folder must end with a separator.
    ''' </summary>
    Private Shared Function ConstructTemplateFilename(ByVal iTechName As String, ByVal iTemplateFilePAth As String) As String
        Return iTemplateFilePAth + iTechName + ".htm"
    End Function

#End Region 'Template Creation and Content

#Region "Save Template"

    ''' <summary>
    ''' Saves under the name and text in the save context. A different name releases the locks held
    ''' under the old name and marks the template new unless overwriting. After the save,
    ''' UpdateTemplateTextAndName runs again with the template's current name and text.
    ''' </summary>
    Public Shared Function SaveTemplateAs(ByVal iTemplate As IWebTemplate, ByVal iTSC As WADObjectSaveContext) As Boolean

        Dim lResult As Boolean

        TraceLog("Saving Template '" + iTemplate.TechName + "' as '" + iTSC.TechName + "'...")

        If iTemplate.TechName <> iTSC.TechName Then
            ReleaseLocks(iTemplate)
            iTemplate.IsNew = Not iTSC.Overwrite
        End If

        iTemplate.UpdateTemplateTextAndName(iTSC.TechName, iTSC.Text)
        lResult = SaveTemplate(iTemplate, iTSC, " ", True)
        iTemplate.UpdateTemplateTextAndName(iTemplate.TechName, iTemplate.TxtLG)

        Return lResult

    End Function

    ''' <summary>
    ''' Same as the context overload, but the name and text are renamed before the save and the
    ''' role, node and overwrite flag are passed on directly.
    ''' </summary>
    Friend Shared Function SaveTemplateAs(ByVal iTemplate As IWebTemplate, ByVal iTechName As String, ByVal iText As String, ByVal iRole As String, ByVal iNode As String, ByVal iOverwrite As Boolean) As Boolean

        Dim lResult As Boolean

        TraceLog("Saving Template '" + iTemplate.TechName + "' as '" + iTechName + "'...")

        If iTemplate.TechName = iTechName Then
            iTemplate.UpdateTemplateTextAndName(iTechName, iText)
        Else
            ReleaseLocks(iTemplate)
            iTemplate.UpdateTemplateTextAndName(iTechName, iText)
            iTemplate.IsNew = Not iOverwrite
        End If

        lResult = SaveTemplate(iTemplate, iRole, iNode, " ", True, iOverwrite)

        Return lResult

    End Function

    Public Shared Function SaveTemplate(ByVal iTemplate As IWebTemplate, ByVal iTSC As WADObjectSaveContext, ByVal iDequeueMode As String, Optional ByVal iWithStatus As Boolean = True) As Boolean

        ' The context must already carry the template's own name. SaveTemplateAs renames the
        ' template before it calls this overload.
        Log.Debug.Assert(iTSC.TechName = iTemplate.TechName, "No information provided")
        Return SaveTemplate(iTemplate, iTSC.Role, iTSC.Node, iDequeueMode, iWithStatus, iTSC.Overwrite)

    End Function

    Friend Shared Function SaveTemplate(ByVal iTemplate As IWebTemplate, ByVal iRole As String, ByVal iNode As String, ByVal iDequeueMode As String, Optional ByVal iWithStatus As Boolean = True, Optional ByVal iOverwrite As Boolean = False) As Boolean

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_SAVING_TEMPLATE", "Saving template '&1' ...", iTemplate.TechName))
        TraceLog("Saving Template '" + iTemplate.TechName + "'...")

        ' Always saves the full template (iSaveRoleRefOnly False) through SaveTemplate40Int.
        SaveTemplate = SaveTemplate40Int(iTemplate, iRole, iNode, iDequeueMode, False, iOverwrite)

        If (SaveTemplate = False) Then
            TraceLog("Saving Template '" + iTemplate.TechName + "' failed")
        Else
            TraceLog("Saving Template '" + iTemplate.TechName + "' OK")
        End If

        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            If (SaveTemplate = False) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_TEMPLATE_COULD_NOTBE_SAVED", "Template could not be saved"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_SAVED_TEMPLATE", "Template was saved."))
            End If

        End If

    End Function

    ''' <summary>
    ''' Offers to save first, then puts the template's start URL on the clipboard as text. A new
    ''' template has no URL and gets an error message instead. Cancel or a failed save returns
    ''' False; True once the URL is on the clipboard.
    ''' </summary>
    Public Shared Function CopyURL(ByVal iTemplate As IWebTemplate, ByVal iForm As Form) As Boolean

        Dim lIsNew As Boolean
        Dim lClipboardMessage As String
        Dim lPromptResult As GlobalConst.PromptSaveTemplateResult
        Dim lURL As String

        If iTemplate Is Nothing Then Exit Function

        lIsNew = False
        ' IsNew is read from the factory's current template, not from iTemplate.
        If WebTemplateFactory.CurTemplate.IsNew Then
            lIsNew = True
        End If

        lPromptResult = WADBackendUIServices.PromptSaveTemplateIfNecessary(iTemplate, iForm, lIsNew)

        If lPromptResult = GlobalConst.PromptSaveTemplateResult.Cancel OrElse lPromptResult = GlobalConst.PromptSaveTemplateResult.Failed Then
            Return False
        End If

        If lPromptResult = GlobalConst.PromptSaveTemplateResult.NotSaved OrElse lPromptResult = GlobalConst.PromptSaveTemplateResult.Saved OrElse lPromptResult = GlobalConst.PromptSaveTemplateResult.NotModified Then

            ' Checked again after the prompt, because a successful save clears IsNew.
            If WebTemplateFactory.CurTemplate.IsNew Then
                Message.[Error](WADR3Text.WADText("993", "Copy URL into Clipboard"), WADR3Text.WADText("X28", "Web Template cannot be executed because it has not yet been saved."))
            Else
                Dim lMessage As String
                Dim lSubRc As Integer = 0
                lMessage = ""
                Dim lBICS_PROV_T_MESSAGE As New RSWAD.BICS_PROV_T_MESSAGE

                Try
                    ' An exception while building the URL goes through ProcessRFCException. The
                    ' lSubRc check below decides whether to continue.
                    lURL = BExURLServices.ConstructStartURL(BExObjectType.Template, iTemplate.TechName, "", lSubRc, lMessage, lBICS_PROV_T_MESSAGE)
                Catch ex As Exception
                    WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RSWAD_URL_GET")
                End Try

                ' Server messages from the URL construction are only shown when the subrc is
                ' nonzero, and then nothing is copied.
                If lSubRc <> 0 Then
                    WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, lMessage, "RSWAD_URL_GET")
                    Return False
                End If

                Try
                    Dim lDataObject As DataObject
                    lDataObject = New DataObject()
                    lDataObject.SetData(DataFormats.Text, lURL)
                    ' The URL is placed on the clipboard as plain text, and the function returns
                    ' what SetClipboard reports.
                    Dim lCopied As Boolean = WADsClipBoardGeneration.SystemServices.SetClipboard(lDataObject)
                    CopyURL = lCopied
                Catch ex As Exception
                    Log.Debug.Exception("$ Clipboard copy ", ex)
                    lClipboardMessage = WADR3Text.R3Text("ID_WP_MSG_CLPBOARD_ERR", "Clipboard could not be opened")
                    Message.MsgBox(lClipboardMessage, MsgBoxStyle.OkOnly, GlobalConst.AppTitle)
                End Try
            End If

        Else
            Log.Debug.Fail("and what now?")
        End If

    End Function

#End Region 'Save Template

    ''' <summary>
    ''' Runs planning-function validation and text alignment for the EXECUTE_PLANNING_FUNCTION
    ''' commands of a template, one RSWAD_PF_WEBPUBGETVH call per command, and adds the returned
    ''' messages to a shared result document.
    ''' </summary>
    Friend Class WADsABAPStackPreexecutionServices

        Friend Shared Function Validate(ByVal iTemplate As WebTemplate, ByRef aResDoc As BExXMLDoc) As Boolean

            Return ValidatePF(iTemplate, aResDoc)

        End Function

        Friend Shared Function AlignTexts(ByVal cTemplate As WebTemplate, ByRef aResDoc As BExXMLDoc) As Boolean

            Return AlignTextsPF(cTemplate, aResDoc)

        End Function
#Region "Planning Function Calls"

        Private Shared Function ValidatePF(ByVal iTemplate As WebTemplate, ByRef aResDoc As BExXMLDoc) As Boolean

            Dim aItem As XmlNode
            Dim lnodelist As XmlNodeList
            Dim lnextresponse As Boolean = False

            ' Selects the planning-function commands from CurrentBestXML.
            lnodelist = iTemplate.CurrentBestXML.SelectNodes("//bi:command[@type='EXECUTE_PLANNING_FUNCTION']", BINamespaceManager.xmlnsmgr())

            If aResDoc Is Nothing Then
                aResDoc = New BExXMLDoc()
            End If
            For Each aItem In lnodelist
                Dim szTagLocation As String
                szTagLocation = WADsBIXDoc.WADTagLocation.GetTagLocation(aItem)
                ' Or evaluates both sides, so every command is sent even after an earlier one
                ' produced messages. The result is True when any command added at least one
                ' message.
                lnextresponse = lnextresponse Or ValidatePF(CType(aItem, XmlElement), aResDoc, szTagLocation)
            Next

            Return lnextresponse

        End Function

        ''' <summary>
        ''' Validates one planning-function command with category "V". It sends the whole owning
        ''' document, the command element and the command's type attribute. Messages come back
        ''' tagged with iTagLocation. It returns True only when at least one message was added, and
        ''' False when no owning template is found or the call fails.
        ''' </summary>
        Private Shared Function ValidatePF(ByVal iNode As System.Xml.XmlElement, ByVal aResDoc As BExXMLDoc, ByVal iTagLocation As String) As Boolean

            'Check Whether to go to Backend

            Dim lItemParam As RSWAD.RSZWMD_X_ITEMPARAM
            Dim ptemplName As String
            Dim lsourceValidate As String
            Dim szWebElementXml As String
            Dim leAtrInfo As RSWAD.RSWEBPUB_T_ATR_F4
            Dim leHtml As RSWAD.RRXW3THTML
            Dim leSUBRC As Integer
            Dim leMESSAGE As String
            Dim ExResultsAsXML As String
            Dim lBICS_PROV_T_MESSAGE As RSWAD.BICS_PROV_T_MESSAGE
            Dim lCLASS As String

            lItemParam = New RSWAD.RSZWMD_X_ITEMPARAM
            lItemParam.PARAMNAME = ""
            lItemParam.PARAMTYPE = ""
            lItemParam.VALUE = ""
            lItemParam.MDITEMNAME = iNode.GetAttribute("type")
            szWebElementXml = iNode.OuterXml
            Dim lresMessages As String
            Dim lCategory As String = "V"
            lresMessages = ""

            ' The template is found through the command's owner document, and its technical name
            ' is sent with the request.
            Dim lTemplate As WebTemplate = WebTemplateFactory.FindTemplateByOwnerDocument(iNode)

            Log.Debug.Assert(Not lTemplate Is Nothing, "No information provided")
            If lTemplate Is Nothing Then
                Return False
            End If

            ptemplName = lTemplate.TechName
            lsourceValidate = iNode.OwnerDocument.OuterXml

            Dim lWEBITEMVALUE_IMPORT As RSWAD.RSWEBPUB_T_PARAMETER
            lWEBITEMVALUE_IMPORT = New RSWAD.RSWEBPUB_T_PARAMETER
            leAtrInfo = New RSWAD.RSWEBPUB_T_ATR_F4
            leHtml = New RSWAD.RRXW3THTML
            lBICS_PROV_T_MESSAGE = New RSWAD.BICS_PROV_T_MESSAGE

            State.ServerCall("RSWAD.RSWAD_PF_WEBPUBGETVH")
            Try
                CommunicationFactory.RSWAD.RSWAD_PF_WEBPUBGETVH(lsourceValidate, szWebElementXml, lItemParam, lresMessages, _
                                        lCategory, ptemplName, ExResultsAsXML, leMESSAGE, lCLASS, leSUBRC, lWEBITEMVALUE_IMPORT, leAtrInfo, leHtml, lBICS_PROV_T_MESSAGE)
                WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, leSUBRC, ExResultsAsXML, "RSWAD_PF_WEBPUBGETVH")
            Catch ex As Exception
                leSUBRC = WADRFCMessageDisplay.ProcessRFCException(ex, leSUBRC, "RSWAD_PF_WEBPUBGETVH")
            End Try

            State.Free()

            ' A failure is traced, logged with the element XML and returns the default, False.
            If (leSUBRC <> 0) Then
                Log.Debug.Assert(BExTrace.TrcApp.TraceVerbose, "RRSWAD_PF_WEBPUBGETVH:V:Validate on Server returned e_subrc=" & leSUBRC)
                WriteLineADMIN("Severe error in call ofRSWAD_PF_WEBPUBGETVH e_subrc=", leSUBRC.ToString, leMESSAGE)
                Log.Push(Log.Level.ERR, szWebElementXml)
            Else
                Log.Debug.Assert(Not BExTrace.TrcApp.TraceVerbose, "outxml=" & leMESSAGE)
                Dim lnumOfMessagesAdded As Integer
                lnumOfMessagesAdded = WADsMessages.AddMessages(aResDoc, leMESSAGE, iTagLocation)
                Return lnumOfMessagesAdded > 0
            End If

        End Function

        ''' <summary>
        ''' Text-alignment counterpart of ValidatePF. It reads commands from the template's XML,
        ''' which must be valid, creates the message document when none was passed, and ORs the
        ''' per-command results.
        ''' </summary>
        Private Shared Function AlignTextsPF(ByVal aTemplate As WebTemplate, ByRef aValidationMessagesDoc As BExXMLDoc) As Boolean

            Dim lnextresponse As Boolean = False
            Log.Trace.Assert(aTemplate.TemplateState.XMLValid, "Unexpected Error:  Attempt to Align Texts for Planning Function on Invalid Document")
            Dim lnodelist As XmlNodeList

            lnodelist = aTemplate.XML.SelectNodes("//bi:command[@type='EXECUTE_PLANNING_FUNCTION']", BINamespaceManager.xmlnsmgr())

            If aValidationMessagesDoc Is Nothing Then
                aValidationMessagesDoc = New BExXMLDoc()
            End If
            Dim aItem As XmlNode
            For Each aItem In lnodelist
                Dim szTagLocation As String
                szTagLocation = WADsBIXDoc.WADTagLocation.GetTagLocation(aItem)
                lnextresponse = lnextresponse Or AlignTextsPF(CType(aItem, XmlElement), aValidationMessagesDoc, szTagLocation)
            Next

            Return lnextresponse
        End Function

        ''' <summary>
        ''' Aligns one planning-function command with category "T". When the call returns HTML, it
        ''' is parsed with namespaces forced, and its root's children are aligned into the command
        ''' element, which changes the template XML in place. Messages are added as in ValidatePF.
        ''' </summary>
        Private Shared Function AlignTextsPF(ByVal aNode As System.Xml.XmlElement, ByVal aValidationMessagesDoc As BExXMLDoc, ByVal iTagLocation As String) As Boolean

            'Check Whether to go to Backend

            Dim lItemParam As RSWAD.RSZWMD_X_ITEMPARAM
            Dim ptemplName As String
            Dim lsourceValidate As String
            Dim szWebElementXml As String
            Dim leAtrInfo As RSWAD.RSWEBPUB_T_ATR_F4
            Dim leHtml As RSWAD.RRXW3THTML
            Dim lBICS_PROV_T_MESSAGE As RSWAD.BICS_PROV_T_MESSAGE
            Dim leSUBRC As Integer
            Dim leMESSAGE As String
            Dim ExResultsAsXML As String
            Dim leHtmlString As String

            lItemParam = New RSWAD.RSZWMD_X_ITEMPARAM
            lItemParam.PARAMNAME = ""
            lItemParam.PARAMTYPE = ""
            lItemParam.VALUE = ""
            lItemParam.MDITEMNAME = aNode.GetAttribute("type")
            szWebElementXml = aNode.OuterXml
            Dim lresMessages As String
            Dim lCategory As String = "T"
            lresMessages = ""

            Dim lTemplate As WebTemplate = WebTemplateFactory.FindTemplateByOwnerDocument(aNode)

            Log.Debug.Assert(Not lTemplate Is Nothing, "No information provided")
            If lTemplate Is Nothing Then
                Return False
            End If

            ptemplName = lTemplate.TechName
            lsourceValidate = aNode.OwnerDocument.OuterXml

            Dim lWEBITEMVALUE_IMPORT As RSWAD.RSWEBPUB_T_PARAMETER
            lWEBITEMVALUE_IMPORT = New RSWAD.RSWEBPUB_T_PARAMETER
            leAtrInfo = New RSWAD.RSWEBPUB_T_ATR_F4
            leHtml = New RSWAD.RRXW3THTML
            lBICS_PROV_T_MESSAGE = New RSWAD.BICS_PROV_T_MESSAGE
            State.ServerCall("RSWAD.RSWAD_PF_WEBPUBGETVH")
            Try
                CommunicationFactory.RSWAD.RSWAD_PF_WEBPUBGETVH(lsourceValidate, szWebElementXml, lItemParam, lresMessages, _
                                        lCategory, ptemplName, ExResultsAsXML, leMESSAGE, leHtmlString, leSUBRC, lWEBITEMVALUE_IMPORT, leAtrInfo, leHtml, lBICS_PROV_T_MESSAGE)
                WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, leSUBRC, ExResultsAsXML, "RSWAD_PF_WEBPUBGETVH")
            Catch ex As Exception
                leSUBRC = WADRFCMessageDisplay.ProcessRFCException(ex, leSUBRC, "RSWAD_PF_WEBPUBGETVH")
            End Try
            State.Free()

            If (leSUBRC <> 0) Then
                Log.Debug.Assert(BExTrace.TrcApp.TraceVerbose, "RRSWAD_PF_WEBPUBGETVH:T:Text Alignment planning function returned e_subrc=" & leSUBRC)
                WriteLineADMIN("Severe error in call ofRSWAD_PF_WEBPUBGETVH e_subrc=", leSUBRC.ToString, leMESSAGE)
                Log.Push(Log.Level.ERR, szWebElementXml)
            Else
                Log.Debug.Assert(Not BExTrace.TrcApp.TraceVerbose, "outxml=" & leMESSAGE)
                If Not leHtmlString = String.Empty Then
                    Dim lXmlDoc As New BExXMLDoc()
                    WADsBIXDoc.LoadXMLForcingNamespaces(lXmlDoc, leHtmlString, Nothing)

                    Log.Debug.Assert(Not lXmlDoc.DocumentElement Is Nothing, "No information provided")
                    BExXMLShared.AlignChildren(aNode, lXmlDoc.DocumentElement)
                End If
                Dim lNumOfMessagesAdded As Integer
                lNumOfMessagesAdded = WADsMessages.AddMessages(aValidationMessagesDoc, leMESSAGE, iTagLocation)
                Return lNumOfMessagesAdded > 0
            End If

        End Function


#End Region ' Planning Function Calls

    End Class

#End Region ' Backend Actions with messages on _documents

#Region "Output Conversions"
    ''' <summary>
    ''' Action codes for RSWAD_TEMPLATE_SERVICES. DeployTemplateInt uses GET_LAUNCH_URL,
    ''' BackendActionInt accepts START_MODELER and START_WIZARD, and RTFMConvertSourceInt uses
    ''' CONVERT_RTFM_BASE64.
    ''' </summary>
    Public Class TEMPLATE_SERVICES_ACTION

        Public Const cACTION_CONVERT_RTFM As String = "CONVERT_RTFM"
        Public Const cACTION_CONVERT_RTFM_BASE64 As String = "CONVERT_RTFM_BASE64"
        Public Const cACTION_GET_LAUNCH_URL As String = "GET_LAUNCH_URL"
        Public Const cACTION_START_MODELER As String = "START_MODELER"
        Public Const cACTION_START_WIZARD As String = "START_WIZARD"

    End Class

#End Region 'Output Conversions

#Region "Transformation"
    ''' <summary>
    ''' Writes a template to a file. Without valid XML it shows a warning and writes the document
    ''' text as indented XML, ignoring the requested format. With valid XML it converts to
    ''' iOutputFormat. Large data is injected in both cases. File errors are reported on the status
    ''' bar and return False.
    ''' </summary>
    Public Shared Function ExportTemplateToFile(ByVal iTemplate As WebTemplate, ByVal iFullFileName As String, Optional ByVal iOutputFormat As WADOutputFormat.EnumFormats = WADOutputFormat.EnumFormats.HTML) As Boolean

        Try
            If Not iTemplate.TemplateState.XMLValid Then
                BExSBMgr.SetSBMessage( _
                    New BExSBMsg( _
                    EnumBEXSBState.WARN _
                    , BExTextPool.BWTextReport("WADREP", "012", "Output Conversion not Possible, no XML Base ") _
                ))
                Dim lDocText As String
                lDocText = iTemplate.ValidDocumentText
                Dim ldoc As BExXMLDoc
                ldoc = New BExXMLDoc()

                ' An XmlException from parsing is not among the caught types, so it propagates to
                ' the caller.
                ldoc.LoadXml(lDocText)

                ' Inject Large Data into Document to Save

                WADsLargeData.injectLargeData(ldoc)
                lDocText = ldoc.ToIndentString

                BExFileServices.StringToFileFN(iFullFileName, lDocText)

                Return True

            Else

                Dim lDocText As String
                lDocText = iTemplate.ValidDocumentText

                ' Inject Large Data into Document to Save

                Dim ldoc As BExXMLDoc
                ldoc = New BExXMLDoc()

                ldoc.LoadXml(lDocText)

                WADsLargeData.injectLargeData(ldoc)
                lDocText = ldoc.ToIndentString

                Dim lresultIsOK As Boolean
                ' The conversion gets the indented XML with large data injected and returns its
                ' own success flag.
                lresultIsOK = WADOutputFormat.ConvertToFile( _
                    iOutputFormat _
                    , lDocText _
                    , iFullFileName _
                    )

                Return lresultIsOK

            End If
        Catch ex As System.IO.DirectoryNotFoundException
            BExSBMgr.SetSBMessage( _
                New BExSBMsgFileIOError(iFullFileName, ex))
            Return False
        Catch ex As System.IO.PathTooLongException
            BExSBMgr.SetSBMessage( _
                New BExSBMsgFileIOError(iFullFileName, ex))
            Return False
        Catch ex As System.IO.IOException
            BExSBMgr.SetSBMessage( _
                New BExSBMsgFileIOError(iFullFileName, ex))
            Return False
        Catch ex As System.UnauthorizedAccessException
            BExSBMgr.SetSBMessage( _
                New BExSBMsgFileIOError(iFullFileName, ex))
            Return False
        End Try

    End Function


#End Region ' Transformation

#Region "Publish reference in Role to BEx Web Library"

    ''' <summary>
    ''' Saves the library item with the given role and node through SaveWebLibItemInt, with a blank
    ''' dequeue mode and the overwrite flag True. Without status it returns right after stopping the
    ''' busy state. With status it only sets the result message.
    ''' </summary>
    Public Shared Function SaveWebLibItemRefInRole(ByVal iWebLibItem As WebLibItem _
                                            , ByVal iRole As String _
                                            , ByVal iNode As String _
                                            , Optional ByVal iWithStatus As Boolean = True) As Boolean


        SetBusyState(True, WADR3Text.WADText("755", "Publishing Web Item '&1' into Role ...", iWebLibItem.TechName))

        TraceLog("Saving Item '" + iWebLibItem.TechName + "' in role '" + iRole + iNode + "'...")

        SaveWebLibItemRefInRole = SaveWebLibItemInt(iWebLibItem, iRole, iNode, " ", True)

        If (SaveWebLibItemRefInRole = False) Then
            TraceLog("Saving Item '" + iWebLibItem.TechName + "' in role '" + iRole + iNode + "' failed")
        Else
            TraceLog("Saving Item '" + iWebLibItem.TechName + "' in role '" + iRole + iNode + "' OK")
        End If


        If Not iWithStatus Then

            SetBusyState(False, "")
            Return SaveWebLibItemRefInRole

        End If


        If (SaveWebLibItemRefInRole = False) Then
            BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("756", "Reusable Item could not be published"))
        Else
            BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("757", "Reusable Item '&1' was published.", iWebLibItem.TechName))
        End If

    End Function


#End Region ' Publish reference in Role to BEx Web Library

#Region "Upload Template (File to Backend) and Deploy"
    Public Shared Function UploadTemplate(ByVal iFullFileName As String, ByVal iTSC As WADObjectSaveContext) As Boolean
        ' Unpacks the save context into the parameter form. iWithStatus keeps its default, True.
        Return UploadTemplate(iTSC.Overwrite, iTSC.TechName, iTSC.Text, iTSC.Role, iTSC.Node, iFullFileName)
    End Function

    ''' <summary>
    ''' Wrapper around UploadTemplateInt with busy state, tracing and status. The result is True
    ''' only when the file parsed as XML and the save returned 0.
    ''' </summary>
    Friend Shared Function UploadTemplate(ByVal iOverwrite As Boolean, ByVal iTechName As String, ByVal iText As String, ByVal iRole As String, ByVal iNode As String, ByVal iFilename As String, Optional ByVal iWithStatus As Boolean = True) As Boolean

        SetBusyState(True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_UPLOADING_TEMPLATE", "Uploading template '&1' as file to server...", iTechName))
        TraceLog("Uploading Template '" + iTechName + "'...")

        UploadTemplate = UploadTemplateInt(iOverwrite, iTechName, iText, iRole, iNode, iFilename)

        If (UploadTemplate = False) Then
            TraceLog("Uploading Template '" + iTechName + "' failed")
        Else
            TraceLog("Uploading Template '" + iTechName + "' OK")
        End If


        If Not iWithStatus Then

            SetBusyState(False, "")

        Else

            If (UploadTemplate = False) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_TEMPLATE_COULD_NOTBE_UPLOADED", "Template could not be uploaded as file to server"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_UPLOADED_TEMPLATE", "Template was uploaded as file to server."))
            End If

        End If

    End Function

#End Region 'Upload Template (File to Backend) and Deploy

#Region "Library Item Change description (Rename) Save and Save As"

#Region "Rename"
    ''' <summary>
    ''' Returns False without saving when the item is Nothing or the description is unchanged.
    ''' Otherwise it sets the text and saves with an empty role and node, a blank dequeue mode and
    ''' status on.
    ''' </summary>
    Public Shared Function RenameWebLibItem(ByVal iWebLibItem As WebLibItem, ByVal iNewDescription As String) As Boolean
        If (iWebLibItem Is Nothing) Then Exit Function

        If (iNewDescription = iWebLibItem.Text) Then Exit Function

        iWebLibItem.Text = iNewDescription

        If (SaveWebLibItem(iWebLibItem, "", "", " ", True) = False) Then Return False

        Return True

    End Function

#End Region ' Rename

    Public Shared Function SaveWebLibItem(ByVal iWebLibItem As WebLibItem, ByVal iDequeueMode As String, Optional ByVal iWithStatus As Boolean = True) As Boolean
        Return SaveWebLibItem(iWebLibItem, "", "", iDequeueMode, iWithStatus)
    End Function

    ''' <summary>
    ''' Save a WebLibItem, which can optionally be rendered.
    ''' </summary>
    ''' <param name="iWebLibItem"></param>
    ''' <param name="iDequeueMode"></param>
    ''' <param name="iWithStatus"></param>
    ''' <returns></returns>
    Public Shared Function SaveWebLibItem(ByVal iWebLibItem As WebLibItem, ByVal iRole As String, ByVal iNode As String, ByVal iDequeueMode As String, Optional ByVal iWithStatus As Boolean = True) As Boolean

        BExSBMgr.SetBusyStateWAD("WAD", True, WADR3Text.R3Text("ID_DLG_PUB_STATUS_SAVING_ITEM", "Saving item '&1' ...", iWebLibItem.TechName))
        SaveWebLibItem = SaveWebLibItemInt(iWebLibItem, iRole, iNode, iDequeueMode, False)

        If Not iWithStatus Then

            BExSBMgr.SetBusyStateWAD("WAD", False)

        Else

            If (SaveWebLibItem = False) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.R3Text("ID_DLG_PUB_STATUS_ITEM_COULD_NOT_BE_SAVED", "Item could not be saved"))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.R3Text("ID_DLG_PUB_STATUS_SAVED_ITEM", "Item was saved."))
            End If
        End If
    End Function


    ''' <summary>
    ''' Save a WebLibItem as new Item and insert a reference into the Item Tag.
    ''' </summary>
    ''' <param name="cItemTag">Insertion Point of New Library Item.</param>
    ''' <param name="iForm"></param>
    ''' <param name="iWithStatus"></param>
    ''' <returns></returns>
    Public Shared Function SaveNewWebLibItem(ByVal cItemTag As XmlElement, Optional ByVal iForm As Form = Nothing, Optional ByVal iWithStatus As Boolean = True) As WebLibItem

        Dim ocs As WADObjectSaveContext

        ocs = WADOSDialogues.CallSaveDialogforNewWebLibItem(iForm)

        If (ocs Is Nothing) Then Return Nothing

        BExSBMgr.SetBusyStateWAD("WAD", True, WADR3Text.WADText("750", "Saving Reusable web item '&1' ...", ocs.TechName))
        SaveNewWebLibItem = SaveNewWebLibItemInt(cItemTag, ocs.TechName, ocs.Text)

        ' Post-processing runs after the save attempt, whether it succeeded or not.
        WADOSDialogues.PostProcessSaveAsNew(ocs)

        If Not iWithStatus Then

            BExSBMgr.SetBusyStateWAD("WAD", False)

        Else

            If (SaveNewWebLibItem Is Nothing) Then
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.ERR, WADR3Text.WADText("751", "Reusable Item could not be saved."))
            Else
                BExSBMgr.SetStatusBarWAD(EnumBEXSBState.OK, WADR3Text.WADText("752", "Reusable Item '&1' was saved.", ocs.TechName))
            End If

        End If

    End Function

#Region "Actual save Routines"

    ''' <summary>
    ''' Saves the template header, texts and XML source in one RZX2_BTMP_SET call. On return code 0
    ''' it clears IsModified and IsNew and marks the template as known on the backend. The
    ''' last-changed metadata and owner are filled in whatever the result.
    ''' </summary>
    Private Shared Function SaveTemplate40Int(ByVal iTemplate As IWebTemplate _
                                            , ByVal iRole As String _
                                            , ByVal iNode As String _
                                            , ByVal iDequeueMode As String _
                                            , Optional ByVal iSaveRoleRefOnly As Boolean = False _
                                            , Optional ByVal iOverwrite As Boolean = False _
                                            ) As Boolean

        'Update the lastchanged meta data

        If (iTemplate Is Nothing) Then Exit Function

        ' Server versions are compared as strings.
        Log.Debug.Assert(CommunicationFactory.SAPConnection.ServerVersion >= "40A00", "No information provided")

        Dim lSubRc As Integer
        Dim lMessagesExist As Boolean
        Dim lRFCMessage As String

        Dim ltitle As String
        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_SAVE_TEMPLATE", "Save Template")
        Dim lBICS_PROV_T_MESSAGE As BICS_PROV_T_MESSAGE
        lBICS_PROV_T_MESSAGE = New BICS_PROV_T_MESSAGE

        'Template and 70 IWeb Template are saved with this function

        State.ServerCall("RZX2.RZX2_BTMP_SET")


        Dim its_HEADTXTHELP As RSDT_X_HEADTXTTable
        Dim its_WEBTEMPLATE As RSZW_X_TEMPLATETEXTTable

        CommunicationFactory.RZX2.RZX2_BTMP_SET_CreateTables(its_HEADTXTHELP, its_WEBTEMPLATE, lBICS_PROV_T_MESSAGE)

        State.Free()

        If (lSubRc <> 0) Then

            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessagesExist)
            If lMessagesExist Then
                Return False
            End If

        End If
        Dim lSavedOn As DateTime
        Dim lU_IPAR_OBJSET As RSDT_IPAR_OBJSET
        Dim lU_X_BTMPHEAD As RSDT_X_BTMPHEAD

        With iTemplate
            lU_IPAR_OBJSET = New RSDT_IPAR_OBJSET
            lU_IPAR_OBJSET.OBJID = .TechName
            ' IS_NEW is "X" only for a new template that is not overwriting an existing one.
            If Not iOverwrite Then
                lU_IPAR_OBJSET.IS_NEW = IIfString(.IsNew, "X", " ")
            Else
                lU_IPAR_OBJSET.IS_NEW = " "
            End If
            lU_IPAR_OBJSET.ROLE = "" 'no role information here.
            ' This request sends an empty role and a node of ten zeros.
            lU_IPAR_OBJSET.NODE = "0000000000"
            lU_IPAR_OBJSET.DEQUEUE_MODE = iDequeueMode

            ' An empty dequeue mode is replaced by a single blank.
            If (lU_IPAR_OBJSET.DEQUEUE_MODE = String.Empty) Then lU_IPAR_OBJSET.DEQUEUE_MODE = " "

            lU_IPAR_OBJSET.SAVEROLEREFONLY = IIfString(iSaveRoleRefOnly, "X", " ")

            ' On servers at or above "30A05" (string comparison), a new or overwritten template
            ' also asks for an exclusive lock, so it stays locked after the save.
            If CommunicationFactory.SAPConnection.ServerVersion >= "30A05" Then
                If iOverwrite Or iTemplate.IsNew Then
                    lU_IPAR_OBJSET.ENQUEUE_MODE = "X"
                Else
                    lU_IPAR_OBJSET.ENQUEUE_MODE = " "
                End If
            End If

            lU_X_BTMPHEAD = New RSDT_X_BTMPHEAD
            lU_X_BTMPHEAD.OBJID = .TechName
            lU_X_BTMPHEAD.TXTLG = .TxtLG
            lU_X_BTMPHEAD.TYPE = "00"
            lU_X_BTMPHEAD.ITEMLIB = " "
            lU_X_BTMPHEAD.VARIABLESCREEN = " "
            lU_X_BTMPHEAD.STATELESS = " "
        End With

        ' Servers below "30A03" bring the GUI to the front before saving.
        If CommunicationFactory.SAPConnection.ServerVersion < "30A03" Then
            Log.Trace.Fail("Here?")
            If Not SAPGUI2front() Then
                Return False
            End If
        End If


        Dim lmessage As String
        lmessage = String.Empty
        Dim lSourceTemplate As String

        'Copy the template object

        lSourceTemplate = iTemplate.ValidDocumentText  ' or + validate

        ' #Action had to be deleted from XML, for TNT being resolved on Read
        ' for Web Templates TnT Merge was done on Read so there is no need for saving
        ' including TnT

        Dim doc As BExXMLDoc
        doc = New BExXMLDoc
        ' CleanseTnTBeforeSave supplies the document to save. Large data is injected, the XML
        ' indented and entities encoded, which mirrors extraction and decoding on load.
        doc = iTemplate.CleanseTnTBeforeSave()
        ' Inject Large Data into Document to Save

        WADsLargeData.injectLargeData(doc)
        lSourceTemplate = doc.ToIndentString
        lSourceTemplate = WADHTMLEntities.StringUCEntityEncodeIfNecessary(lSourceTemplate)

        ' Copies the template texts into the table that the set call sends.
        iTemplate.GetTemplateTextsFromR3Table(its_WEBTEMPLATE)

        Dim ls_EPAR_OBJSET As RSDT_EPAR_OBJSET
        ls_EPAR_OBJSET = New RSDT_EPAR_OBJSET

        ' The local save time is kept as a fallback for LastChangedOn.
        lSavedOn = Date.Now

        State.ServerCall("RZX2.RZX2_BTMP_SET")
        Try
            CommunicationFactory.RZX2.RZX2_BTMP_SET(lSourceTemplate, lU_IPAR_OBJSET, lU_X_BTMPHEAD, _
                lRFCMessage, lSubRc, ls_EPAR_OBJSET, its_HEADTXTHELP, its_WEBTEMPLATE, lBICS_PROV_T_MESSAGE)
            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, lRFCMessage, "RZX2_BTMP_SET")
        Catch ex As Exception
            lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RZX2_BTMP_SET")
        End Try
        State.Free()

        'Set the MetaData

        If lU_X_BTMPHEAD.TIMESTMP = 0 Then
            ' Without a server timestamp, the local time parts are concatenated without zero
            ' padding, so a one-digit month or hour contributes one character.
            iTemplate.LastChangedOn = CStr(lSavedOn.Year) & _
                 CStr(lSavedOn.Month) & _
                 CStr(lSavedOn.Day) & _
                 CStr(lSavedOn.Hour) & _
                 CStr(lSavedOn.Minute) & _
                 CStr(lSavedOn.Second)
        Else
            iTemplate.LastChangedOn = lU_X_BTMPHEAD.TIMESTMP.ToString()
        End If

        ' A blank last-changer falls back to the connection's user. An empty owner then takes the
        ' last-changer.
        If lU_X_BTMPHEAD.TSTPNM = "" Then
            iTemplate.LastChangedBy = CommunicationFactory.SAPConnection.BWUser
        Else
            iTemplate.LastChangedBy = lU_X_BTMPHEAD.TSTPNM
        End If

        If iTemplate.Owner Is Nothing OrElse iTemplate.Owner = "" Then
            iTemplate.Owner = iTemplate.LastChangedBy
        End If

        ' Only return code 0 counts as saved. A failure leaves IsModified and IsNew as they were.
        If Not lSubRc = 0 Then

            SaveTemplate40Int = False

        Else

            SaveTemplate40Int = True
            iTemplate.IsModified = False
            If iTemplate.IsNew Then
                iTemplate.IsNew = False
            End If

            iTemplate.BEknown = True

        End If

    End Function

    ''' <summary>
    ''' Saves the template whose XML source is read from iFullFilename, with iText as its header
    ''' text. Role and node go through SafeR3String. A source that does not parse as XML returns False
    ''' before any save call.
    ''' </summary>
    Private Shared Function UploadTemplateInt(ByVal iOverwrite As Boolean, ByVal iTechName As String, ByVal iText As String, ByVal iRole As String, ByVal iNode As String, ByVal iFullFilename As String) As Boolean

        Dim lmessage As String
        Dim lSubRc As Integer
        Dim lMessagesExist As Boolean

        Log.Debug.Assert(CommunicationFactory.SAPConnection.ServerVersion >= "40A00", "No information provided")
        Dim lBICS_PROV_T_MESSAGE As BICS_PROV_T_MESSAGE
        lBICS_PROV_T_MESSAGE = New BICS_PROV_T_MESSAGE
        Dim ltitle As String
        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_SAVE_TEMPLATE", "Save Template")


        'Template and 70 IWeb Template are saved with this function
        State.ServerCall("RZX2.RZX2_BTMP_SET")

        Dim its_HEADTXTHELP As RSDT_X_HEADTXTTable
        Dim its_WEBTEMPLATE As RSZW_X_TEMPLATETEXTTable

        CommunicationFactory.RZX2.RZX2_BTMP_SET_CreateTables(its_HEADTXTHELP, its_WEBTEMPLATE, lBICS_PROV_T_MESSAGE)


        If (lSubRc <> 0) Then

            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessagesExist)
            If lMessagesExist Then
                State.Free()
                Return False
            End If

        End If

        Dim lU_IPAR_OBJSET As RSDT_IPAR_OBJSET
        lU_IPAR_OBJSET = New RSDT_IPAR_OBJSET
        lU_IPAR_OBJSET.OBJID = iTechName
        If Not iOverwrite Then
            ' Inside this branch iOverwrite is False, so IS_NEW is always "X" here, and an
            ' overwrite sends blank.
            lU_IPAR_OBJSET.IS_NEW = IIfString(Not iOverwrite, "X", " ")
        Else
            lU_IPAR_OBJSET.IS_NEW = " "
        End If
        ' SafeR3String turns an empty or Nothing role or node into a single blank.
        lU_IPAR_OBJSET.ROLE = SafeR3String(iRole)
        lU_IPAR_OBJSET.NODE = SafeR3String(iNode)
        lU_IPAR_OBJSET.DEQUEUE_MODE = " "

        If (lU_IPAR_OBJSET.DEQUEUE_MODE = String.Empty) Then lU_IPAR_OBJSET.DEQUEUE_MODE = " "

        lU_IPAR_OBJSET.SAVEROLEREFONLY = IIfString(False, "X", " ")

        If CommunicationFactory.SAPConnection.ServerVersion >= "30A05" Then
            ' Here the exclusive lock is requested only when overwriting, since there is no
            ' template object whose IsNew could be read.
            If iOverwrite Then
                lU_IPAR_OBJSET.ENQUEUE_MODE = "X"
            Else
                lU_IPAR_OBJSET.ENQUEUE_MODE = " "
            End If
        End If

        Dim lU_X_BTMPHEAD As RSDT_X_BTMPHEAD
        lU_X_BTMPHEAD = New RSDT_X_BTMPHEAD
        lU_X_BTMPHEAD.OBJID = iTechName
        lU_X_BTMPHEAD.TXTLG = iText
        lU_X_BTMPHEAD.TYPE = "00"
        lU_X_BTMPHEAD.ITEMLIB = " "
        lU_X_BTMPHEAD.VARIABLESCREEN = " "
        lU_X_BTMPHEAD.STATELESS = " "


        Dim lmessage2 As String
        lmessage2 = String.Empty
        Dim lSource As String
        ' The file is read and parsed before the save. Content that is not XML frees the call
        ' state and returns False without a set call.
        lSource = BExFileServices.FileToStringFN(iFullFilename)

        'Check valid xml here
        Dim lDoc As New BExXMLDoc
        Try
            lDoc.LoadXml(lSource)
        Catch ex As Exception
            Log.Trace.Exception(ex, "Ha, Nice Try, Teh source is not xml")
            State.Free()
            Return False
        End Try


        ' Inject Large Data into Document to Save
        WADsLargeData.injectLargeData(lDoc)
        lSource = lDoc.ToIndentString

        lSource = WADHTMLEntities.StringUCEntityEncodeIfNecessary(lSource)

        Dim ls_EPAR_OBJSET As RSDT_EPAR_OBJSET
        ' A new empty text table replaces the one from CreateTables, so the upload sends no
        ' template text rows.
        its_WEBTEMPLATE = New RSZW_X_TEMPLATETEXTTable

        ls_EPAR_OBJSET = New RSDT_EPAR_OBJSET


        Try
            CommunicationFactory.RZX2.RZX2_BTMP_SET(lSource, lU_IPAR_OBJSET, lU_X_BTMPHEAD, _
                    lmessage, lSubRc, ls_EPAR_OBJSET, its_HEADTXTHELP, its_WEBTEMPLATE, lBICS_PROV_T_MESSAGE)
            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, lmessage, "RZX2_BTMP_SET")
        Catch ex As Exception
            lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RZX2_BTMP_SET")
        End Try

        State.Free()
        If Not lSubRc = 0 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Reads a template's data with READ_TMPLDATA "X" and replaces the contents of the caller's
    ''' blob-info and blob-data tables with copies of the returned rows. A failure with logged
    ''' messages leaves the caller's tables unchanged.
    ''' </summary>
    Private Shared Sub CopyTemplateBlobData(ByVal iTechName As String, ByVal itBlobInfo As RSZW_BLOBINFOTable, ByVal itBlobData As RSZW_BLOBDATATable)

        Log.Debug.Fail("How here?")

        Dim lt_ITEM As RSZW_ITEMTable
        Dim lt_QVIEW As RSZW_QUERYVIEWTable
        Dim lBlobData As RSZW_BLOBDATATable
        Dim lBlobInfo As RSZW_BLOBINFOTable
        Dim lITEMATTR As RSZW_ITEMATTRTable
        Dim lTT_BLOBDATA As RSZW_BLOBDATATable
        Dim lTT_BLOBINFO As RSZW_BLOBINFOTable
        Dim lT_TMPLINFO As RSZW_EPAR_TMPLINFOGETTable
        Dim leTemplInfo As RSZW_TEMPLATETable

        Dim lt_TMPLINFO_IPAR As RSZW_IPAR_TMPLINFOGETTable


        Dim ltitle As String
        Dim lMessagesExist As Boolean
        Dim lSubRc As Integer

        ltitle = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_GET_INFO", "Read template info")
        State.ServerCall("RZX2.RZX2_TEMPLATE_INFO_GET")
        CommunicationFactory.RZX2.RZX2_TEMPLATE_INFO_GET_CreateTables(lt_TMPLINFO_IPAR, lt_ITEM, lt_QVIEW, lBlobData, lBlobInfo, _
                                     lITEMATTR, lTT_BLOBDATA, lTT_BLOBINFO, lT_TMPLINFO, leTemplInfo)
        State.Free()
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessagesExist)
            If lMessagesExist Then Exit Sub
        End If

        Dim ls_TMPLINFO_IPAR As RSZW_IPAR_TMPLINFOGET

        ls_TMPLINFO_IPAR = CType(lt_TMPLINFO_IPAR.AddNew, RSZW_IPAR_TMPLINFOGET)
        ls_TMPLINFO_IPAR.TMPLID = iTechName
        ls_TMPLINFO_IPAR.CHECK_EXISTANCE = ""
        ls_TMPLINFO_IPAR.READ_TMPLDATA = "X"

        State.ServerCall("RZX2.RZX2_TEMPLATE_INFO_GET")
        CommunicationFactory.RZX2.RZX2_TEMPLATE_INFO_GET(lSubRc _
                                                           , lt_TMPLINFO_IPAR, lt_ITEM, lt_QVIEW _
                                                           , lBlobData, lBlobInfo, lITEMATTR _
                                                           , lTT_BLOBDATA, lTT_BLOBINFO, lT_TMPLINFO _
                                                           , leTemplInfo)
        State.Free()
        If lSubRc <> 0 Then
            CommunicationFactory.HandleSubRc(lSubRc, ltitle, lMessagesExist)
            If lMessagesExist Then Exit Sub
        End If

        ' The target tables are cleared first, so the copy replaces rather than appends.
        itBlobInfo.Clear()

        Dim ltBlobInfo As RSZW_BLOBINFO
        Dim litBlobInfo As RSZW_BLOBINFO

        For Each ltBlobInfo In lBlobInfo
            litBlobInfo = CType(itBlobInfo.AddNew, RSZW_BLOBINFO)
            CommunicationFactory.RZX2.CopyContent_RSZW_BLOBINFO(ltBlobInfo, litBlobInfo)
        Next

        itBlobData.Clear()

        Dim ltBlobData As RSZW_BLOBDATA
        Dim litBlobData As RSZW_BLOBDATA

        For Each ltBlobData In lBlobData
            litBlobData = CType(itBlobData.AddNew, RSZW_BLOBDATA)
            CommunicationFactory.RZX2.CopyContent_RSZW_BLOBDATA(ltBlobData, litBlobData)
        Next

    End Sub


#End Region 'Actual save Routines

#Region "Library Item Save Backends"

    ''' <summary>
    ''' Creates the item from the tag, saves it with an empty role and node and a blank dequeue
    ''' mode, registers and aligns it in the item factory, and finally points the tag at it. A
    ''' failed save returns Nothing and leaves the tag unchanged.
    ''' </summary>
    Private Shared Function SaveNewWebLibItemInt(ByVal iItemTag As XmlElement _
                                                , ByVal iTechName As String _
                                                , ByVal iText As String _
                                                ) As WebLibItem

        ' create a Reference Item in the Library
        ' Create new Item, Clever Copy, and have Best Guess Attributes in Item Information
        Dim lNewLibItem As WebLibItem

        lNewLibItem = WebLibItemFactory.NewWebLibItemFromItemTag(iItemTag, iTechName, iText)

        If Not SaveWebLibItemInt(lNewLibItem, "", "", " ", False) Then Return Nothing

        ' The factory may return a different instance, and that instance's node is what the tag
        ' gets.
        lNewLibItem = WebLibItemFactory.AssureRegisteredAndAligned(lNewLibItem)

        UpdateItemTagWithNewItem(iItemTag, lNewLibItem.pNode)

        Return lNewLibItem

    End Function

    ''' <summary>
    ''' Saves an item's XML, header and texts with RZX2_BITM_SET and clears IsNew and IsModified on
    ''' return code 0. A new item sends IS_NEW "X" and asks for a shared lock. Otherwise IS_NEW is
    ''' "" and the enqueue mode blank.
    ''' </summary>
    Private Shared Function SaveWebLibItemInt(ByVal iWebLibItem As WebLibItem, ByVal iRole As String, ByVal iNode As String, ByVal iDequeueMode As String, Optional ByVal iOverwrite As Boolean = False) As Boolean

        Dim lmessage As String
        Dim lEPAR_OBJSET As RSDT_EPAR_OBJSET
        Dim lU_IPAR_OBJSET As RSDT_IPAR_OBJSET

        lU_IPAR_OBJSET = New RSDT_IPAR_OBJSET
        lU_IPAR_OBJSET.OBJID = iWebLibItem.TechName
        lU_IPAR_OBJSET.IS_NEW = IIfString(iWebLibItem.IsNew, "X", "")
        lU_IPAR_OBJSET.DEQUEUE_MODE = iDequeueMode
        lU_IPAR_OBJSET.ROLE = iRole
        lU_IPAR_OBJSET.NODE = iNode

        If iWebLibItem.IsNew Then
            lU_IPAR_OBJSET.ENQUEUE_MODE = "S"
        Else
            lU_IPAR_OBJSET.ENQUEUE_MODE = " "
        End If


        Dim lU_X_BTMPHEAD As RSDT_X_BITMHEAD
        lU_X_BTMPHEAD = New RSDT_X_BITMHEAD
        lU_X_BTMPHEAD.OBJID = iWebLibItem.TechName
        lU_X_BTMPHEAD.TXTLG = iWebLibItem.Text

        ' TYPE and REN_NAME both take the item node's renderer type.
        lU_X_BTMPHEAD.TYPE = WebLibItem.RendType(iWebLibItem.pNode)
        lU_X_BTMPHEAD.REN_NAME = WebLibItem.RendType(iWebLibItem.pNode)

        Dim ls_HEADTXT As RSDT_X_HEADTXTTable
        Dim lt_WEBTEMPLATE As RSZW_X_TEMPLATETEXTTable

        ' Inject Large Data into Item before Saving

        Dim ldoc As BExXMLDoc
        ' The save document is built from the item node, so large data is injected into that
        ' document and not into the node the caller passed in.
        ldoc = New BExXMLDoc(iWebLibItem.pNode)

        WADsLargeData.injectLargeData(ldoc)

        Dim lSubRc As Integer

        Try
            ' The "webitem" attribute is removed from the saved root element. A failure is only
            ' logged.
            CType(ldoc.FirstChild, XmlElement).Attributes.RemoveNamedItem("webitem")
        Catch ex As Exception
            Log.Debug.Exception(ex, "What is wrong here?")
        End Try

        Dim lResultItem As String
        lResultItem = (ldoc.OuterXml)
        ' Entities are encoded as in the template save, and the texts are copied into tables
        ' before the call.
        lResultItem = WADHTMLEntities.StringUCEntityEncodeIfNecessary(lResultItem)

        iWebLibItem.GetTextIntoR3Table(ls_HEADTXT, lt_WEBTEMPLATE)

        Dim lBICS_PROV_T_MESSAGE As BICS_PROV_T_MESSAGE
        lBICS_PROV_T_MESSAGE = New BICS_PROV_T_MESSAGE
        State.ServerCall("RZX2.RZX2_BITM_SET")
        Try
            CommunicationFactory.RZX2.RZX2_BITM_SET(lResultItem, lU_IPAR_OBJSET, lU_X_BTMPHEAD, _
                      lmessage, lSubRc, lEPAR_OBJSET, ls_HEADTXT, lt_WEBTEMPLATE, lBICS_PROV_T_MESSAGE)
            WADRFCMessageDisplay.processRFCResult(lBICS_PROV_T_MESSAGE, lSubRc, lmessage, "RZX2_BITM_SET")
        Catch ex As Exception
            lSubRc = WADRFCMessageDisplay.ProcessRFCException(ex, lSubRc, "RZX2_BITM_SET")
        End Try
        State.Free()

        If lSubRc = 0 Then

            iWebLibItem.IsNew = False
            iWebLibItem.IsModified = False
            Return True
        Else
            Return False
        End If

    End Function

    Private Shared Sub UpdateItemTagWithNewItem(ByVal iItemTag As XmlElement, ByVal iLibItem As XmlElement)

        With iItemTag
            ' The tag's webitem attribute is set to the new item's technical name, so the template
            ' refers to the saved library item.
            iItemTag.SetAttribute("webitem", WebLibItem.TechName(iLibItem))

            '11.01.07 30D Delete All Parameters from the Item Tag. They are Transferred to the WebLibItem 
            ' during Publishing and should not be written to the Templates Web Part.
            ' Parameters purged from the Web Item should, however, still be written.

            WebLibItemFactory.RemoveParamteresButKeepRWIPurgedParameters(iItemTag)

        End With


    End Sub

    ''' <summary>
    ''' Delegates the chart blob conversion to the 3.5 chart backend service.
    ''' </summary>
    Private Shared Sub ChartObjToBLOBTablexxx(ByVal iChartBlob As IChartBlobInfo3x _
                                          , ByVal iBlobID As String _
                                          , ByRef etBlobInfo As RSZW_BLOBINFOTable _
                                          , ByRef etBlobData As RSZW_BLOBDATATable _
                                          )

        ChartBlobInfo3x.WADBackendServicesChart35.ChartObjToBLOBTable(iChartBlob, iBlobID, etBlobInfo, etBlobData)
    End Sub

    ''' <summary>
    ''' Two-digit upper-case hex. 10 gives "0A" and 200 gives "C8".
    ''' </summary>
    Private Shared Function Byte2Str(ByRef b As Byte) As String

        If b < 16 Then
            Byte2Str = "0" + Hex(b)
        Else
            Byte2Str = Hex(b)
        End If

    End Function

    Private Shared Function ByteStream2Str(ByRef s As String) As String
        Dim p As String
        Dim j As Integer
        Dim k As Integer

        k = s.Length

        For j = 1 To k
            Dim lByte As Byte = CByte(s.Substring(j, 1))
            p = p + Byte2Str(lByte)
        Next
        Return p
    End Function
#End Region 'Library Item Save Backends

#End Region 'Library Item Change description (Rename) Save and Save As

#Region "Set Status Bar State"
    ''' <summary>
    ''' True starts the busy indicator under the application prefix and shows iText in the busy
    ''' state. False stops it and ignores iText.
    ''' </summary>
    Private Shared Sub SetBusyState(ByVal iBusyFlag As Boolean, Optional ByVal iText As String = "")
        If iBusyFlag Then
            BExSBMgr.StartBusy(BExTrace.APPPrefix)
            BExSBMgr.SetStatusBar(EnumBEXSBState.BUSY, iText)
        Else
            BExSBMgr.StopBusy(BExTrace.APPPrefix)
        End If
    End Sub
#End Region

#Region "Some General Stuff - Move somewhere later"

    ''' <summary>
    ''' Asks the backend through RSAH_ENSURE_GUI_VISIBLE with "X" to make its GUI visible, and
    ''' returns True whatever the outcome. SaveTemplate40Int uses the result to decide whether to
    ''' continue.
    ''' </summary>
    Public Shared Function SAPGUI2front() As Boolean

        Dim foreground As Integer

        foreground = GlobFuncDef.SystemParametersInfo(8193, 0, 0, 0)

        CommunicationFactory.RSAH.RSAH_ENSURE_GUI_VISIBLE("X")

        Return True

    End Function

    ''' <summary>
    ''' Requests the GUI hidden by sending a blank flag, and returns True.
    ''' </summary>
    Private Shared Function SAPGUI2invisible() As Boolean

        Dim lSAPGUIVisible As New FixedLengthString(1)
        lSAPGUIVisible.Value = " "
        CommunicationFactory.RSAH.RSAH_ENSURE_GUI_VISIBLE(" ")

        Return True

    End Function


#Region "Get Local Item Used By List"

    ''' <summary>
    ''' Fills etUsedBy with one row for each open template that uses the given item, with the item
    ''' as "IT" and the template as referencing object "HT" with its text. Exit For stops at the
    ''' first match, so a template that uses the item several times still gives one row.
    ''' </summary>
    Friend Shared Sub GetLocalItemUselist(ByVal iItem As XmlElement _
                  , ByRef etUsedBy As RSZW_USELISTTable _
                  )
        Dim et_TMPLIOBJDEL As RSZW_EPAR_OBJDELETETable
        Dim it_TMPLDEL As RSZW_IPAR_OBJDELETETable

        CommunicationFactory.RZX2.RZX2_OBJECT_DELETE_CreateTables(it_TMPLDEL, et_TMPLIOBJDEL, etUsedBy)


        Dim litem As XmlElement
        Dim let_USELIST As RSZW_USELIST
        Dim lTemplate As IWebTemplate
        Dim lUsedItems As Hashtable

        For Each lTemplate In WebTemplateFactory.AllTemplates

            lUsedItems = UsedItems(lTemplate, False)

            For Each litem In lUsedItems.Values
                If WebLibItem.TechName(litem) <> WebLibItem.TechName(iItem) Then
                    Continue For
                Else
                    let_USELIST = CType(etUsedBy.AddNew, RSZW_USELIST)
                    let_USELIST.OBJID = WebLibItem.TechName(iItem)
                    let_USELIST.OBJTYPE = "IT"
                    let_USELIST.REFTYPE = "3"
                    let_USELIST.REFOBJID = lTemplate.TechName
                    let_USELIST.REFOBJTYPE = "HT"
                    let_USELIST.REFOBJTEXT = lTemplate.TxtLG
                    let_USELIST.REFOBJICON = "688"
                    Exit For
                End If
            Next
        Next

    End Sub

#End Region

    ''' <summary>
    ''' Loads every library item that the template references through a webitem attribute and that
    ''' the item factory does not yet hold, each with a shared ("S") lock, which leaves IsLocked
    ''' False. A template without XML returns False at once.
    ''' </summary>
    Public Shared Function MergeTemplateBackEndInformationLoadItemsNew(ByVal iTemplate As IWebTemplate) As Boolean

        If CType(iTemplate, WebTemplate).XML Is Nothing Then Return False

        'Grab all the Items and Mine for Items that need to be Launched 

        Dim lItemColl As XmlNodeList
        Dim lItem As XmlElement
        Dim lrefName As String

        lItemColl = CType(iTemplate, WebTemplate).XML.SelectNodes("//bi:item[@webitem]", BINamespaceManager.xmlnsmgr)
        For Each lItem In lItemColl
            lrefName = lItem.GetAttribute("webitem")
            If WebLibItemFactory.FindWebLibItemByTechName(lrefName) Is Nothing Then
                ' this Web Item is not yet loaded
                ' the full name is not known, therefore the full name will be picked up from
                ' the Text parameter of the Tag.
                LoadWebLibItem(lrefName, "S")
            End If
        Next


    End Function


    ''' <summary>
    ''' Nothing or "" becomes a single blank, and any other value is returned unchanged.
    ''' </summary>
    Private Shared Function SafeR3String(ByVal iStr As String) As String
        If iStr Is Nothing OrElse iStr = String.Empty Then
            Return " "
        End If
        Return iStr
    End Function

#End Region 'Some General Stuff - Move somewhere later

End Class
