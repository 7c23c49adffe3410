' Stands in for the BI server's function group RZX2: reading, writing, locking and deleting web
' templates (BTMP, 3.x HT) and reusable web items (BITM), template info and stylesheet lists.
Namespace com.sap.bi.et.Communication

    Public Class RZX2

#Region "Tables, rows and structures"
        Public Class BICS_PROV_S_MESSAGE
            Inherits BicsMessage
        End Class
        Public Class BICS_PROV_T_MESSAGE
            Inherits RfcTable(Of BICS_PROV_S_MESSAGE)
        End Class
        Public Class RSZW_IPAR_STYLESH
            Public FOLDER As String
        End Class
        Public Class RSZW_IPAR_STYLESHTable
            Inherits RfcTable(Of RSZW_IPAR_STYLESH)
        End Class
        Public Class W3HTML
            Public LINE As String
        End Class
        Public Class W3HTMLTable
            Inherits RfcTable(Of W3HTML)
        End Class
        Public Class RSDT_X_HEADTXT
            Public LANGU, TXTLG As String
        End Class
        Public Class RSDT_X_HEADTXTTable
            Inherits RfcTable(Of RSDT_X_HEADTXT)
        End Class
        Public Class RSZW_X_TEMPLATETEXT
            Public TEXTID, LANGU, TXTLG As String
        End Class
        Public Class RSZW_X_TEMPLATETEXTTable
            Inherits RfcTable(Of RSZW_X_TEMPLATETEXT)
        End Class
        Public Class RSDT_IPAR_OBJGET
            Public OBJID, ENQUEUE_MODE, AS_COPY, CHECK_AUTH_ONLY As String
        End Class
        Public Class RSDT_EPAR_OBJGET
            Public CHANGE_AUTH, DISPL_AUTH As String
        End Class
        Public Class RSDT_X_BITMHEAD
            Public VERSION As Integer
            Public OBJID, TXTLG, TYPE, REN_NAME As String
        End Class
        Public Class RSDT_X_BTMPHEAD
            Public VERSION As Integer
            Public TIMESTMP As Decimal
            Public OBJID, TXTLG, OWNER, TSTPNM, TYPE, ITEMLIB, VARIABLESCREEN, STATELESS As String
        End Class
        Public Class RSDT_IPAR_OBJSET
            Public OBJID, IS_NEW, ROLE, NODE, DEQUEUE_MODE, SAVEROLEREFONLY, ENQUEUE_MODE As String
        End Class
        Public Class RSDT_EPAR_OBJSET
        End Class
        Public Class RSZW_IPAR_OBJENQUEUE
            Public OBJID, OBJTYPE, ENQUEUE_MODE As String
        End Class
        Public Class RSZW_IPAR_OBJENQUEUETable
            Inherits RfcTable(Of RSZW_IPAR_OBJENQUEUE)
        End Class
        Public Class RSZW_IPAR_OBJDEQUEUE
            Public OBJID, OBJTYPE, DEQUEUE_MODE As String
        End Class
        Public Class RSZW_IPAR_OBJDEQUEUETable
            Inherits RfcTable(Of RSZW_IPAR_OBJDEQUEUE)
        End Class
        Public Class RSZW_IPAR_TMPLGET
            Public TMPLID, FILENAME, WITH_BLOBS, ITEMLIB, ENQUEUE_MODE, AS_COPY, CHECK_AUTH_ONLY As String
        End Class
        Public Class RSZW_IPAR_TMPLGETTable
            Inherits RfcTable(Of RSZW_IPAR_TMPLGET)
        End Class
        Public Class RSZW_EPAR_TMPLGET
            Public CHANGE_AUTH, DISPL_AUTH As String
        End Class
        Public Class RSZW_EPAR_TMPLGETTable
            Inherits RfcTable(Of RSZW_EPAR_TMPLGET)
        End Class
        Public Class RSZW_TEMPLATE
            Public TMPLID, TEXT, ITEMLIB, TYPE, VARIABLESCREEN, STATELESS As String
        End Class
        Public Class RSZW_TEMPLATETable
            Inherits RfcTable(Of RSZW_TEMPLATE)
        End Class
        ''' <summary>
        ''' In this stub this structure has no fields, and neither do RSZW_BLOBINFO, RSZW_ITEMATTR
        ''' or the result structures of template info, template set and delete. Their rows therefore
        ''' carry no data, and CopyContent_RSZW_BLOBDATA and CopyContent_RSZW_BLOBINFO copy nothing.
        ''' On the BI server each of these is a dictionary structure, and ABAP does not allow a
        ''' structure without components.
        ''' </summary>
        Public Class RSZW_BLOBDATA
        End Class
        Public Class RSZW_BLOBDATATable
            Inherits RfcTable(Of RSZW_BLOBDATA)
        End Class
        Public Class RSZW_BLOBINFO
        End Class
        Public Class RSZW_BLOBINFOTable
            Inherits RfcTable(Of RSZW_BLOBINFO)
        End Class
        Public Class RSZW_ITEM
            Public ITEMID As String
        End Class
        Public Class RSZW_ITEMTable
            Inherits RfcTable(Of RSZW_ITEM)
        End Class
        Public Class RSZW_ITEMATTR
        End Class
        Public Class RSZW_ITEMATTRTable
            Inherits RfcTable(Of RSZW_ITEMATTR)
        End Class
        Public Class RSZW_QUERYVIEW
            Public QUERYVIEWID, INFOCUBE As String
        End Class
        Public Class RSZW_QUERYVIEWTable
            Inherits RfcTable(Of RSZW_QUERYVIEW)
        End Class
        Public Class RSZW_IPAR_TMPLINFOGET
            Public TMPLID, CHECK_EXISTANCE, READ_TMPLDATA As String
        End Class
        Public Class RSZW_IPAR_TMPLINFOGETTable
            Inherits RfcTable(Of RSZW_IPAR_TMPLINFOGET)
        End Class
        Public Class RSZW_EPAR_TMPLINFOGET
        End Class
        Public Class RSZW_EPAR_TMPLINFOGETTable
            Inherits RfcTable(Of RSZW_EPAR_TMPLINFOGET)
        End Class
        Public Class RSZW_IPAR_TMPLSET
            Public TMPLID, FILENAME, IS_NEW, ROLE, NODE, DEQUEUE_MODE, SAVEROLEREFONLY, ENQUEUE_MODE As String
        End Class
        Public Class RSZW_IPAR_TMPLSETTable
            Inherits RfcTable(Of RSZW_IPAR_TMPLSET)
        End Class
        Public Class RSZW_EPAR_TMPLSET
        End Class
        Public Class RSZW_EPAR_TMPLSETTable
            Inherits RfcTable(Of RSZW_EPAR_TMPLSET)
        End Class
        Public Class RSZW_USELIST
            Public OBJID, OBJTYPE, REFTYPE, REFOBJID, REFOBJTYPE, REFOBJTEXT, REFOBJICON As String
        End Class
        Public Class RSZW_USELISTTable
            Inherits RfcTable(Of RSZW_USELIST)
        End Class
        Public Class RSZW_IPAR_OBJDELETE
            Public OBJID, OBJTYPE As String
        End Class
        Public Class RSZW_IPAR_OBJDELETETable
            Inherits RfcTable(Of RSZW_IPAR_OBJDELETE)
        End Class
        ''' <summary>One row per object asked to delete; DELETED is "X" when it was deleted.</summary>
        Public Class RSZW_EPAR_OBJDELETE
        End Class
        Public Class RSZW_EPAR_OBJDELETETable
            Inherits RfcTable(Of RSZW_EPAR_OBJDELETE)
        End Class
#End Region

#Region "Stylesheets"
        Public Sub RZX2_GET_STYLESHEETS_CreateTables(ByRef eFolders As RSZW_IPAR_STYLESHTable, ByRef eDetails As W3HTMLTable)
            eFolders = New RSZW_IPAR_STYLESHTable
            eDetails = New W3HTMLTable
        End Sub

        ''' <summary>Lists the files kept under each asked folder of the MIME repository (&lt;system&gt;/MIME/&lt;folder&gt;) as "folder/file";
        ''' subrc 4 when none of the folders exists.</summary>
        Public Sub RZX2_GET_STYLESHEETS(ByRef eSubrc As Integer, ByVal iFolders As RSZW_IPAR_STYLESHTable, ByRef eDetails As W3HTMLTable)
            Repository.Ensure(eDetails).Clear()
            eSubrc = 4
            For Each lFolder As RSZW_IPAR_STYLESH In iFolders
                ' The stub looks each folder up as a directory on the local disk through
                ' Directory, whereas the BI server reads the folder from its own MIME repository.
                Dim lDir As String = Repository.Folder("MIME", lFolder.FOLDER.Trim("/"c))
                If Not Directory.Exists(lDir) Then Continue For
                eSubrc = 0
                Dim lFiles As String() = Directory.GetFiles(lDir)
                Array.Sort(lFiles, StringComparer.Ordinal)
                For Each lFile As String In lFiles
                    eDetails.AddNew().LINE = lFolder.FOLDER.Trim("/"c) & "/" & Path.GetFileName(lFile)
                Next
            Next
        End Sub
#End Region

#Region "7.0 templates and reusable web items"
        Public Sub RZX2_BTMP_GET_CreateTables(ByRef eHeadTexts As RSDT_X_HEADTXTTable, ByRef eMessages As BICS_PROV_T_MESSAGE, ByRef eTexts As RSZW_X_TEMPLATETEXTTable)
            eHeadTexts = New RSDT_X_HEADTXTTable
            eMessages = New BICS_PROV_T_MESSAGE
            eTexts = New RSZW_X_TEMPLATETEXTTable
        End Sub

        Public Sub RZX2_BITM_GET_CreateTables(ByRef eHeadTexts As RSDT_X_HEADTXTTable, ByRef eMessages As BICS_PROV_T_MESSAGE, ByRef eTexts As RSZW_X_TEMPLATETEXTTable)
            RZX2_BTMP_GET_CreateTables(eHeadTexts, eMessages, eTexts)
        End Sub

        Public Sub RZX2_BTMP_SET_CreateTables(ByRef eHeadTexts As RSDT_X_HEADTXTTable, ByRef eTexts As RSZW_X_TEMPLATETEXTTable, ByRef eMessages As BICS_PROV_T_MESSAGE)
            RZX2_BTMP_GET_CreateTables(eHeadTexts, eMessages, eTexts)
        End Sub

        Public Sub RZX2_BTMP_GET(ByVal iPar As RSDT_IPAR_OBJGET, ByRef eSource As String, ByRef eClass As String, ByRef eSubrc As Integer,
                                 ByRef eHead As RSDT_X_BTMPHEAD, ByRef ePar As RSDT_EPAR_OBJGET, ByRef eHeadTexts As RSDT_X_HEADTXTTable,
                                 ByRef eMessages As BICS_PROV_T_MESSAGE, ByRef eTexts As RSZW_X_TEMPLATETEXTTable)
            Dim lObject As XmlElement = ReadObject("BTMP", iPar, eSource, eSubrc, ePar, eHeadTexts, eMessages, eTexts)
            eClass = ""
            eHead = New RSDT_X_BTMPHEAD
            If lObject Is Nothing Then Return
            With eHead
                .OBJID = Repository.Attr(lObject, "id")
                .TXTLG = Repository.Attr(lObject, "text")
                .OWNER = Repository.Attr(lObject, "owner")
                .TSTPNM = Repository.Attr(lObject, "changedby")
                .TIMESTMP = Val(Repository.Attr(lObject, "changedon"))
                .VERSION = CInt(Val(Repository.Attr(lObject, "version")))
                .TYPE = Repository.Attr(lObject, "type")
                .ITEMLIB = Repository.Attr(lObject, "itemlib")
                .VARIABLESCREEN = Repository.Attr(lObject, "variablescreen")
                .STATELESS = Repository.Attr(lObject, "stateless")
            End With
        End Sub

        Public Sub RZX2_BITM_GET(ByVal iPar As RSDT_IPAR_OBJGET, ByRef eSource As String, ByRef eClass As String, ByRef eSubrc As Integer,
                                 ByRef eHead As RSDT_X_BITMHEAD, ByRef ePar As RSDT_EPAR_OBJGET, ByRef eHeadTexts As RSDT_X_HEADTXTTable,
                                 ByRef eMessages As BICS_PROV_T_MESSAGE, ByRef eTexts As RSZW_X_TEMPLATETEXTTable)
            Dim lObject As XmlElement = ReadObject("BITM", iPar, eSource, eSubrc, ePar, eHeadTexts, eMessages, eTexts)
            eClass = ""
            eHead = New RSDT_X_BITMHEAD
            If lObject Is Nothing Then Return
            With eHead
                .OBJID = Repository.Attr(lObject, "id")
                .TXTLG = Repository.Attr(lObject, "text")
                .VERSION = CInt(Val(Repository.Attr(lObject, "version")))
                .TYPE = Repository.Attr(lObject, "type")
                .REN_NAME = Repository.Attr(lObject, "renname")
            End With
        End Sub

        ''' <summary>
        ''' Common part of the reads: the stored object (Nothing and subrc 4 when missing; CHECK_AUTH_ONLY
        ''' then answers only the authorizations; subrc 8 when ENQUEUE_MODE clashes with another user's
        ''' lock; AS_COPY reads without a lock).
        ''' </summary>
        Private Shared Function ReadObject(ByVal iType As String, ByVal iPar As RSDT_IPAR_OBJGET, ByRef eSource As String, ByRef eSubrc As Integer,
                                           ByRef ePar As RSDT_EPAR_OBJGET, ByRef eHeadTexts As RSDT_X_HEADTXTTable,
                                           ByRef eMessages As BICS_PROV_T_MESSAGE, ByRef eTexts As RSZW_X_TEMPLATETEXTTable) As XmlElement
            Repository.Ensure(eHeadTexts).Clear()
            Repository.Ensure(eMessages).Clear()
            Repository.Ensure(eTexts).Clear()
            ePar = New RSDT_EPAR_OBJGET With {.CHANGE_AUTH = Repository.Auth("change"), .DISPL_AUTH = Repository.Auth("display")}
            eSource = ""
            eSubrc = 0
            Dim lObject As XmlElement = Repository.Load(iType, iPar.OBJID)
            If lObject Is Nothing Then
                eSubrc = 4
                Repository.AddMessage(eMessages, "001", iType & " &1 does not exist", iPar.OBJID)
                Return Nothing
            End If
            If iPar.CHECK_AUTH_ONLY = "X" Then Return Nothing
            lObject.SetAttribute("id", Repository.StoredId(iType, iPar.OBJID, lObject))
            If iPar.AS_COPY <> "X" AndAlso Not Repository.Enqueue(iType, lObject.GetAttribute("id"), iPar.ENQUEUE_MODE) Then
                eSubrc = 8
                Repository.AddMessage(eMessages, "002", iType & " &1 is locked by user " & Repository.OtherHolder(iType, iPar.OBJID), iPar.OBJID)
                Return Nothing
            End If
            eSource = Repository.Source(lObject)
            For Each lText As XmlElement In lObject.SelectNodes("headtext")
                eHeadTexts.Add(New RSDT_X_HEADTXT With {.LANGU = lText.GetAttribute("langu"), .TXTLG = lText.GetAttribute("txtlg")})
            Next
            For Each lText As XmlElement In lObject.SelectNodes("text")
                eTexts.Add(New RSZW_X_TEMPLATETEXT With {.TEXTID = lText.GetAttribute("id"), .LANGU = lText.GetAttribute("langu"), .TXTLG = lText.GetAttribute("txtlg")})
            Next
            Return lObject
        End Function

        Public Sub RZX2_BTMP_SET(ByVal iSource As String, ByVal iPar As RSDT_IPAR_OBJSET, ByVal cHead As RSDT_X_BTMPHEAD, ByRef eMessage As String,
                                 ByRef eSubrc As Integer, ByRef ePar As RSDT_EPAR_OBJSET, ByVal iHeadTexts As RSDT_X_HEADTXTTable,
                                 ByVal iTexts As RSZW_X_TEMPLATETEXTTable, ByRef eMessages As BICS_PROV_T_MESSAGE)
            ePar = New RSDT_EPAR_OBJSET
            eMessage = ""
            Dim lObject As XmlElement = WriteObject("BTMP", iPar, iSource, eSubrc, eMessages, iHeadTexts, iTexts,
                                                    {"text", cHead.TXTLG, "version", Version(cHead.VERSION), "type", cHead.TYPE, "itemlib", cHead.ITEMLIB,
                                                     "variablescreen", cHead.VARIABLESCREEN, "stateless", cHead.STATELESS})
            If lObject Is Nothing Then Return
            cHead.OBJID = lObject.GetAttribute("id")
            cHead.TIMESTMP = CDec(lObject.GetAttribute("changedon"))
            cHead.TSTPNM = lObject.GetAttribute("changedby")
            cHead.OWNER = lObject.GetAttribute("owner")
        End Sub

        Public Sub RZX2_BITM_SET(ByVal iSource As String, ByVal iPar As RSDT_IPAR_OBJSET, ByVal cHead As RSDT_X_BITMHEAD, ByRef eMessage As String,
                                 ByRef eSubrc As Integer, ByRef ePar As RSDT_EPAR_OBJSET, ByVal iHeadTexts As RSDT_X_HEADTXTTable,
                                 ByVal iTexts As RSZW_X_TEMPLATETEXTTable, ByRef eMessages As BICS_PROV_T_MESSAGE)
            ePar = New RSDT_EPAR_OBJSET
            eMessage = ""
            Dim lObject As XmlElement = WriteObject("BITM", iPar, iSource, eSubrc, eMessages, iHeadTexts, iTexts,
                                                    {"text", cHead.TXTLG, "version", Version(cHead.VERSION), "type", cHead.TYPE, "renname", cHead.REN_NAME})
            If lObject IsNot Nothing Then cHead.OBJID = lObject.GetAttribute("id")
        End Sub

        ''' <summary>A header's version as stored: "" for none (0), so that the stored version stays.</summary>
        Private Shared Function Version(ByVal iVersion As Integer) As String
            If iVersion = 0 Then Return ""
            Return CStr(iVersion)
        End Function

        Private Shared Function WriteObject(ByVal iType As String, ByVal iPar As RSDT_IPAR_OBJSET, ByVal iSource As String, ByRef eSubrc As Integer,
                                            ByRef eMessages As BICS_PROV_T_MESSAGE, ByVal iHeadTexts As RSDT_X_HEADTXTTable,
                                            ByVal iTexts As RSZW_X_TEMPLATETEXTTable, ByVal iAttributes As String()) As XmlElement
            With iPar
                Return WriteObject(iType, .OBJID, .IS_NEW, .ENQUEUE_MODE, .DEQUEUE_MODE, .ROLE, .NODE, .SAVEROLEREFONLY, iSource, eSubrc, eMessages, iHeadTexts, iTexts, iAttributes)
            End With
        End Function

        ''' <summary>
        ''' Common part of the writes: refuses IS_NEW = "X" for an existing object (subrc 4) and an
        ''' object locked by another user (subrc 8); otherwise stores the object under its stored id
        ''' (source, header attributes, owner kept from the first save, changed by and on, texts; the
        ''' stored version and the head texts of languages not sent stay), takes ENQUEUE_MODE and
        ''' releases DEQUEUE_MODE. A non-blank role records the object's reference in it; with
        ''' SAVEROLEREFONLY = "X" only the reference is recorded (the object must exist) and Nothing
        ''' is returned.
        ''' </summary>
        Private Shared Function WriteObject(ByVal iType As String, ByVal iId As String, ByVal iIsNew As String, ByVal iEnqueue As String, ByVal iDequeue As String,
                                            ByVal iRole As String, ByVal iNode As String, ByVal iRefOnly As String, ByVal iSource As String,
                                            ByRef eSubrc As Integer, ByRef eMessages As BICS_PROV_T_MESSAGE, ByVal iHeadTexts As RSDT_X_HEADTXTTable,
                                            ByVal iTexts As RSZW_X_TEMPLATETEXTTable, ByVal iAttributes As String()) As XmlElement
            Repository.Ensure(eMessages).Clear()
            eSubrc = 0
            Dim lOld As XmlElement = Repository.Load(iType, iId)
            Dim lHolder As String = Repository.OtherHolder(iType, iId)
            If iRefOnly = "X" AndAlso lOld IsNot Nothing Then
                If Trim(iRole) <> "" Then Repository.AddRoleRef(iType, Repository.StoredId(iType, iId, lOld), iRole, iNode)
                Return Nothing
            ElseIf iRefOnly = "X" Then
                eSubrc = 4
                Repository.AddMessage(eMessages, "001", iType & " &1 does not exist", iId)
                Return Nothing
            ElseIf String.IsNullOrEmpty(iId) Then
                eSubrc = 4
                Repository.AddMessage(eMessages, "003", iType & ": no technical name given", "")
                Return Nothing
            ElseIf iIsNew = "X" AndAlso lOld IsNot Nothing Then
                eSubrc = 4
                Repository.AddMessage(eMessages, "004", iType & " &1 already exists", iId)
                Return Nothing
            ElseIf lHolder <> "" Then
                eSubrc = 8
                Repository.AddMessage(eMessages, "002", iType & " &1 is locked by user " & lHolder, iId)
                Return Nothing
            End If
            Dim lDoc As New XmlDocument
            Dim lObject As XmlElement = lDoc.CreateElement("object")
            lDoc.AppendChild(lObject)
            lObject.SetAttribute("id", Repository.StoredId(iType, iId, lOld))
            For i As Integer = 0 To iAttributes.Length - 2 Step 2
                If Not String.IsNullOrEmpty(Trim(iAttributes(i + 1))) Then lObject.SetAttribute(iAttributes(i), iAttributes(i + 1))
            Next
            If Not lObject.HasAttribute("version") AndAlso Repository.Attr(lOld, "version") <> "" Then lObject.SetAttribute("version", lOld.GetAttribute("version"))
            Dim lOwner As String = Repository.Attr(lOld, "owner")
            lObject.SetAttribute("owner", If(lOwner = "", Repository.User, lOwner))
            lObject.SetAttribute("changedby", Repository.User)
            lObject.SetAttribute("changedon", Repository.TimeStamp().ToString())
            lObject.AppendChild(lDoc.CreateElement("source")).InnerText = If(iSource, "")
            WriteTexts(lObject, lOld, iHeadTexts, iTexts)
            Repository.Save(iType, lObject)
            Repository.Enqueue(iType, lObject.GetAttribute("id"), iEnqueue)
            If Trim(iDequeue) <> "" Then Repository.Dequeue(iType, lObject.GetAttribute("id"), iDequeue)
            If Trim(iRole) <> "" Then Repository.AddRoleRef(iType, lObject.GetAttribute("id"), iRole, iNode)
            Return lObject
        End Function

        Private Shared Sub WriteTexts(ByVal iObject As XmlElement, ByVal iOld As XmlElement, ByVal iHeadTexts As RSDT_X_HEADTXTTable, ByVal iTexts As RSZW_X_TEMPLATETEXTTable)
            Dim lText As XmlElement
            Dim lSent As New List(Of String)
            For Each lRow As RSDT_X_HEADTXT In If(iHeadTexts, New RSDT_X_HEADTXTTable)
                lText = CType(iObject.AppendChild(iObject.OwnerDocument.CreateElement("headtext")), XmlElement)
                lText.SetAttribute("langu", lRow.LANGU)
                lText.SetAttribute("txtlg", lRow.TXTLG)
                lSent.Add(lRow.LANGU)
            Next
            If iOld IsNot Nothing Then
                For Each lOldText As XmlElement In iOld.SelectNodes("headtext")
                    If Not lSent.Contains(lOldText.GetAttribute("langu")) Then iObject.AppendChild(iObject.OwnerDocument.ImportNode(lOldText, True))
                Next
            End If
            For Each lRow As RSZW_X_TEMPLATETEXT In If(iTexts, New RSZW_X_TEMPLATETEXTTable)
                lText = CType(iObject.AppendChild(iObject.OwnerDocument.CreateElement("text")), XmlElement)
                lText.SetAttribute("id", lRow.TEXTID)
                lText.SetAttribute("langu", lRow.LANGU)
                lText.SetAttribute("txtlg", lRow.TXTLG)
            Next
        End Sub
#End Region

#Region "Locks and delete"
        Public Sub RZX2_OBJECT_ENQUEUE_CreateTables(ByRef eLocks As RSZW_IPAR_OBJENQUEUETable)
            eLocks = New RSZW_IPAR_OBJENQUEUETable
        End Sub

        ''' <summary>Takes all the asked locks, or none (subrc 8) when one clashes with another user's lock.</summary>
        Public Sub RZX2_OBJECT_ENQUEUE(ByRef eSubrc As Integer, ByVal iLocks As RSZW_IPAR_OBJENQUEUETable)
            Dim lRequests As New List(Of String())
            For Each lRow As RSZW_IPAR_OBJENQUEUE In iLocks
                lRequests.Add({lRow.OBJTYPE, lRow.OBJID, If(lRow.ENQUEUE_MODE, "")})
            Next
            eSubrc = If(Repository.Enqueue(lRequests), 0, 8)
        End Sub

        Public Sub RZX2_OBJECT_DEQUEUE_CreateTables(ByRef eLocks As RSZW_IPAR_OBJDEQUEUETable)
            eLocks = New RSZW_IPAR_OBJDEQUEUETable
        End Sub

        Public Sub RZX2_OBJECT_DEQUEUE(ByRef eSubrc As Integer, ByVal iLocks As RSZW_IPAR_OBJDEQUEUETable)
            For Each lRow As RSZW_IPAR_OBJDEQUEUE In iLocks
                Repository.Dequeue(lRow.OBJTYPE, lRow.OBJID, lRow.DEQUEUE_MODE)
            Next
            eSubrc = 0
        End Sub

        Public Sub RZX2_OBJECT_DELETE_CreateTables(ByRef eObjects As RSZW_IPAR_OBJDELETETable, ByRef eResults As RSZW_EPAR_OBJDELETETable, ByRef eUseList As RSZW_USELISTTable)
            eObjects = New RSZW_IPAR_OBJDELETETable
            eResults = New RSZW_EPAR_OBJDELETETable
            eUseList = New RSZW_USELISTTable
        End Sub

        ''' <summary>
        ''' Deletes each asked object (OBJTYPE, OBJID) with its locks. Not deleted, and a nonzero subrc:
        ''' a missing object (4), one locked by another user (8), a reusable item that templates
        ''' still reference through webitem="ID" (4; they are listed in the use list).
        ''' </summary>
        Public Sub RZX2_OBJECT_DELETE(ByRef eSubrc As Integer, ByVal iObjects As RSZW_IPAR_OBJDELETETable, ByRef eResults As RSZW_EPAR_OBJDELETETable, ByRef eUseList As RSZW_USELISTTable)
            Repository.Ensure(eResults).Clear()
            Repository.Ensure(eUseList).Clear()
            eSubrc = 0
            For Each lRow As RSZW_IPAR_OBJDELETE In iObjects
                If Not Repository.Exists(lRow.OBJTYPE, lRow.OBJID) Then
                    eSubrc = 4
                    Continue For
                End If
                If Repository.OtherHolder(lRow.OBJTYPE, lRow.OBJID) <> "" Then
                    eSubrc = 8
                    Continue For
                End If
                If lRow.OBJTYPE = "BITM" Then
                    Dim lUsers As List(Of String) = Repository.TemplatesUsing(lRow.OBJID)
                    For Each lUser As String In lUsers
                        eUseList.Add(New RSZW_USELIST With {.OBJID = lRow.OBJID, .OBJTYPE = "BITM", .REFTYPE = "3", .REFOBJID = lUser,
                                                            .REFOBJTYPE = "BTMP", .REFOBJTEXT = Repository.Attr(Repository.Load("BTMP", lUser), "text"), .REFOBJICON = "688"})
                    Next
                    If lUsers.Count > 0 Then
                        eSubrc = 4
                        Continue For
                    End If
                End If
                Repository.Delete(lRow.OBJTYPE, lRow.OBJID)
                Repository.Dequeue(lRow.OBJTYPE, lRow.OBJID, "", True)
            Next
        End Sub
#End Region

#Region "3.x templates"
        Public Sub RZX2_TEMPLATE_GET_CreateTables(ByRef ePar As RSZW_IPAR_TMPLGETTable, ByRef eTemplate As RSZW_TEMPLATETable, ByRef eBlobData As RSZW_BLOBDATATable,
                                                  ByRef eBlobInfo As RSZW_BLOBINFOTable, ByRef eItem As RSZW_ITEMTable, ByRef eItemAttr As RSZW_ITEMATTRTable,
                                                  ByRef eBlobDataValue As RSZW_BLOBDATATable, ByRef eBlobInfoValue As RSZW_BLOBINFOTable, ByRef eResult As RSZW_EPAR_TMPLGETTable)
            ePar = New RSZW_IPAR_TMPLGETTable
            eTemplate = New RSZW_TEMPLATETable
            eBlobData = New RSZW_BLOBDATATable
            eBlobInfo = New RSZW_BLOBINFOTable
            eItem = New RSZW_ITEMTable
            eItemAttr = New RSZW_ITEMATTRTable
            eBlobDataValue = New RSZW_BLOBDATATable
            eBlobInfoValue = New RSZW_BLOBINFOTable
            eResult = New RSZW_EPAR_TMPLGETTable
        End Sub

        ' A 3.x read finds HT first, then a 7.0 template (BTMP) of that name, so
        ' that the import's existence check (TS CheckTemplateExists) sees 7.0 templates too.
        Private Shared Function TemplateType(ByVal iId As String) As String
            Return If(Repository.Exists("HT", iId) OrElse Not Repository.Exists("BTMP", iId), "HT", "BTMP")
        End Function

        ''' <summary>
        ''' Reads the template of the first request row: its stored source into eText and its header
        ''' row into eTemplate (subrc 4 when missing, 8 on a lock clash); eResult gets the user's
        ''' authorizations. CHECK_AUTH_ONLY = "X" answers only those (subrc 4 still for a missing one).
        ''' </summary>
        Public Sub RZX2_TEMPLATE_GET(ByRef eSubrc As Integer, ByRef eText As String, ByVal iPar As RSZW_IPAR_TMPLGETTable, ByRef eTemplate As RSZW_TEMPLATETable,
                                     ByRef eBlobData As RSZW_BLOBDATATable, ByRef eBlobInfo As RSZW_BLOBINFOTable, ByRef eItem As RSZW_ITEMTable,
                                     ByRef eItemAttr As RSZW_ITEMATTRTable, ByRef eBlobDataValue As RSZW_BLOBDATATable, ByRef eBlobInfoValue As RSZW_BLOBINFOTable,
                                     ByRef eResult As RSZW_EPAR_TMPLGETTable)
            Repository.Ensure(eTemplate).Clear()
            Repository.Ensure(eResult).Clear()
            Repository.Ensure(eBlobData)
            Repository.Ensure(eBlobInfo)
            Repository.Ensure(eItem)
            Repository.Ensure(eItemAttr)
            Repository.Ensure(eBlobDataValue)
            Repository.Ensure(eBlobInfoValue)
            eSubrc = 0
            eText = ""
            Dim lPar As RSZW_IPAR_TMPLGET = iPar(0)
            eResult.Add(New RSZW_EPAR_TMPLGET With {.CHANGE_AUTH = Repository.Auth("change"), .DISPL_AUTH = Repository.Auth("display")})
            Dim lType As String = TemplateType(lPar.TMPLID)
            Dim lObject As XmlElement = Repository.Load(lType, lPar.TMPLID)
            If lObject Is Nothing Then
                eSubrc = 4
                Return
            End If
            If lPar.CHECK_AUTH_ONLY = "X" Then Return
            If lPar.AS_COPY <> "X" AndAlso Not Repository.Enqueue(lType, Repository.StoredId(lType, lPar.TMPLID, lObject), lPar.ENQUEUE_MODE) Then
                eSubrc = 8
                Return
            End If
            eText = Repository.Source(lObject)
            eTemplate.Add(New RSZW_TEMPLATE With {.TMPLID = Repository.StoredId(lType, lPar.TMPLID, lObject), .TEXT = lObject.GetAttribute("text"),
                                                  .ITEMLIB = lObject.GetAttribute("itemlib"), .TYPE = lObject.GetAttribute("type"),
                                                  .VARIABLESCREEN = lObject.GetAttribute("variablescreen"), .STATELESS = lObject.GetAttribute("stateless")})
        End Sub

        Public Sub RZX2_TEMPLATE_INFO_GET_CreateTables(ByRef ePar As RSZW_IPAR_TMPLINFOGETTable, ByRef eItem As RSZW_ITEMTable, ByRef eQueryView As RSZW_QUERYVIEWTable,
                                                       ByRef eBlobData As RSZW_BLOBDATATable, ByRef eBlobInfo As RSZW_BLOBINFOTable, ByRef eItemAttr As RSZW_ITEMATTRTable,
                                                       ByRef eBlobDataValue As RSZW_BLOBDATATable, ByRef eBlobInfoValue As RSZW_BLOBINFOTable,
                                                       ByRef eResult As RSZW_EPAR_TMPLINFOGETTable, ByRef eTemplate As RSZW_TEMPLATETable)
            ePar = New RSZW_IPAR_TMPLINFOGETTable
            eItem = New RSZW_ITEMTable
            eQueryView = New RSZW_QUERYVIEWTable
            eBlobData = New RSZW_BLOBDATATable
            eBlobInfo = New RSZW_BLOBINFOTable
            eItemAttr = New RSZW_ITEMATTRTable
            eBlobDataValue = New RSZW_BLOBDATATable
            eBlobInfoValue = New RSZW_BLOBINFOTable
            eResult = New RSZW_EPAR_TMPLINFOGETTable
            eTemplate = New RSZW_TEMPLATETable
        End Sub

        ''' <summary>
        ''' Answers which of the asked objects exist by keeping only their rows: cItem keeps the
        ''' reusable items (BITM) that exist, cQueryView the query views (VWQV) or queries (QU) that
        ''' exist.
        ''' </summary>
        Public Sub RZX2_TEMPLATE_INFO_GET(ByRef eSubrc As Integer, ByVal iPar As RSZW_IPAR_TMPLINFOGETTable, ByRef cItem As RSZW_ITEMTable,
                                          ByRef cQueryView As RSZW_QUERYVIEWTable, ByRef eBlobData As RSZW_BLOBDATATable, ByRef eBlobInfo As RSZW_BLOBINFOTable,
                                          ByRef eItemAttr As RSZW_ITEMATTRTable, ByRef eBlobDataValue As RSZW_BLOBDATATable,
                                          ByRef eBlobInfoValue As RSZW_BLOBINFOTable, ByRef eResult As RSZW_EPAR_TMPLINFOGETTable, ByRef eTemplate As RSZW_TEMPLATETable)
            Repository.Ensure(eBlobData)
            Repository.Ensure(eBlobInfo)
            Repository.Ensure(eItemAttr)
            Repository.Ensure(eBlobDataValue)
            Repository.Ensure(eBlobInfoValue)
            Repository.Ensure(eResult)
            Repository.Ensure(eTemplate)
            Repository.Ensure(cItem).RemoveAll(Function(r) Not Repository.Exists("BITM", r.ITEMID))
            Repository.Ensure(cQueryView).RemoveAll(Function(r) Not Repository.Exists("VWQV", r.QUERYVIEWID) AndAlso Not Repository.Exists("QU", r.QUERYVIEWID))
            eSubrc = 0
        End Sub

        Public Sub RZX2_TEMPLATE_SET_CreateTables(ByRef ePar As RSZW_IPAR_TMPLSETTable, ByRef eBlobData As RSZW_BLOBDATATable, ByRef eBlobInfo As RSZW_BLOBINFOTable,
                                                  ByRef eTemplate As RSZW_TEMPLATETable, ByRef eResult As RSZW_EPAR_TMPLSETTable)
            ePar = New RSZW_IPAR_TMPLSETTable
            eBlobData = New RSZW_BLOBDATATable
            eBlobInfo = New RSZW_BLOBINFOTable
            eTemplate = New RSZW_TEMPLATETable
            eResult = New RSZW_EPAR_TMPLSETTable
        End Sub

        ''' <summary>Stores a 3.x template (HT): the file content as its source, the header from eTemplate's first row; same rules as the 7.0 writes.</summary>
        Public Sub RZX2_TEMPLATE_SET(ByVal iContent As String, ByRef eSubrc As Integer, ByVal iPar As RSZW_IPAR_TMPLSETTable, ByVal iBlobData As RSZW_BLOBDATATable,
                                     ByVal iBlobInfo As RSZW_BLOBINFOTable, ByVal iTemplate As RSZW_TEMPLATETable, ByRef eResult As RSZW_EPAR_TMPLSETTable)
            Repository.Ensure(eResult)
            Dim lPar As RSZW_IPAR_TMPLSET = iPar(0)
            Dim lHead As RSZW_TEMPLATE = If(iTemplate.Count > 0, iTemplate(0), New RSZW_TEMPLATE)
            WriteObject("HT", lPar.TMPLID, lPar.IS_NEW, lPar.ENQUEUE_MODE, lPar.DEQUEUE_MODE, lPar.ROLE, lPar.NODE, lPar.SAVEROLEREFONLY, iContent, eSubrc, Nothing, Nothing, Nothing,
                        {"text", lHead.TEXT, "type", lHead.TYPE, "itemlib", lHead.ITEMLIB, "variablescreen", lHead.VARIABLESCREEN, "stateless", lHead.STATELESS})
        End Sub

        Public Sub CopyContent_RSZW_BLOBINFO(ByVal iSource As RSZW_BLOBINFO, ByVal iTarget As RSZW_BLOBINFO)
            CopyFields(iSource, iTarget)
        End Sub

        Public Sub CopyContent_RSZW_BLOBDATA(ByVal iSource As RSZW_BLOBDATA, ByVal iTarget As RSZW_BLOBDATA)
            CopyFields(iSource, iTarget)
        End Sub

        Private Shared Sub CopyFields(ByVal iSource As Object, ByVal iTarget As Object)
            For Each lField As Reflection.FieldInfo In iSource.GetType().GetFields()
                lField.SetValue(iTarget, lField.GetValue(iSource))
            Next
        End Sub
#End Region

    End Class

End Namespace
