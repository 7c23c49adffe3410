Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.common.CACommonGuiServices
Imports com.sap.bi.et.wad.WADConst

Namespace Global.com.sap.bi.et.BExOpenSaveServices

    ''' <summary>
    ''' The open/save service on the server: lists objects through RSOBJS_GET_NODES, deletes through
    ''' RZX2_OBJECT_DELETE, records folder (role) references through RZX2_BTMP_SET or RZX2_BITM_SET,
    ''' and keeps the history in memory for the process.
    ''' </summary>
    Friend Class OSR3Provider
        Implements IOSServicesProvider

        ''' <summary>
        ''' Holds one history list per object type, kept only for the provider's lifetime;
        ''' OSServicesFactory keeps a single provider per process. Remember creates the lists on
        ''' first use.
        ''' </summary>
        Private ReadOnly mHistory As New Dictionary(Of BExObjectType, OSHistory)

        ''' <summary>
        ''' Makes one RSOBJS_GET_NODES call per type, with empty search parameters, and appends the
        ''' results in the order of iTypes. A nonzero subrc is handed to HandleSubRc under the
        ''' dialog title, and then the returned nodes are read as on success.
        ''' </summary>
        Private Shared Function ListNodes(ByVal iTypes() As BExObjectType, ByVal iTitle As String) As List(Of OSObjectInfo)
            Dim lList As New List(Of OSObjectInfo)
            For Each lType As BExObjectType In iTypes
                Dim lParams As New RSOBJS_RFC_INTERFACE.RSOBJS_S_INPUT_PARAMS
                ' For example, Template becomes "BTMP" and RRI becomes "QU".
                lParams.OBJ_TYPE = BExObjectConversions.ObjType2ServerType(lType)
                Dim lNodes As New RSOBJS_RFC_INTERFACE.RSOBJS_T_NODES_RFC
                Dim lProps As New RSOBJS_RFC_INTERFACE.RSOBJS_T_NODE_PROPERTIES
                Dim lMessages As New RSOBJS_RFC_INTERFACE.BICS_PROV_T_MESSAGE
                Dim lSubrc As Integer
                CommunicationFactory.RSOBJS_RFC_INTERFACE.RSOBJS_GET_NODES(lParams, New RSOBJS_RFC_INTERFACE.RSOBJS_S_SEARCH_PARAMS, _
                    New RSOBJS_RFC_INTERFACE.RSOBJS_T_SEARCH_ATTR, lNodes, lProps, lMessages, lSubrc)
                If lSubrc <> 0 Then
                    Dim lLogged As Boolean
                    CommunicationFactory.HandleSubRc(lSubrc, iTitle, lLogged)
                End If
                For Each lNode As RSOBJS_RFC_INTERFACE.RSOBJS_S_NODES_RFC In lNodes
                    Dim lInfo As OSObjectInfo = NewInfo(lType, lNode.OBJ_NAME, lNode.TXTLG)
                    ' NewInfo sets the key to the technical name; here the server's own key
                    ' replaces it.
                    lInfo.ObjKey = lNode.OBJ_KEY
                    lInfo.AttributeKey = lNode.ATTRIBUTE_KEY
                    lList.Add(lInfo)
                Next
            Next
            Return lList
        End Function

        ''' <summary>
        ''' A Nothing text becomes "" so the dialog's columns never receive Nothing. ObjKey defaults
        ''' to the technical name, and AttributeKey stays "".
        ''' </summary>
        Private Shared Function NewInfo(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iText As String) As OSObjectInfo
            Dim lInfo As New OSObjectInfo
            lInfo.ObjType = iType
            lInfo.ObjTechName = iTechName
            lInfo.ObjKey = iTechName
            lInfo.ObjText = If(iText, "")
            Return lInfo
        End Function

        ''' <summary>Puts the object first in its type's history, once.</summary>
        Private Sub Remember(ByVal iInfo As OSObjectInfo)
            If Not mHistory.ContainsKey(iInfo.ObjType) Then mHistory(iInfo.ObjType) = New OSHistory
            Forget(mHistory(iInfo.ObjType), iInfo.ObjType, iInfo.ObjTechName)
            mHistory(iInfo.ObjType).Insert(0, New OSHistoryEntry(iInfo))
        End Sub

        ''' <summary>Records the object's reference in the folder (role) on the server; True when the server took it.</summary>
        Private Shared Function RecordInFolder(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iFolder As OSFolderInfo) As Boolean
            Dim lPar As New RZX2.RSDT_IPAR_OBJSET
            lPar.OBJID = iTechName
            lPar.ROLE = iFolder.FolderID
            lPar.NODE = iFolder.FolderObjID
            lPar.SAVEROLEREFONLY = "X"
            Dim lMessage As String = ""
            Dim lSubrc As Integer
            Dim lEPar As RZX2.RSDT_EPAR_OBJSET = Nothing
            Dim lMessages As RZX2.BICS_PROV_T_MESSAGE = Nothing
            ' weblibitem has the same value as IWebITEM, so reusable items go to RZX2_BITM_SET.
            ' Every other type, queries included, goes to RZX2_BTMP_SET.
            If iType = BExObjectType.weblibitem Then
                CommunicationFactory.RZX2.RZX2_BITM_SET("", lPar, New RZX2.RSDT_X_BITMHEAD, lMessage, lSubrc, lEPar, Nothing, Nothing, lMessages)
            Else
                CommunicationFactory.RZX2.RZX2_BTMP_SET("", lPar, New RZX2.RSDT_X_BTMPHEAD, lMessage, lSubrc, lEPar, Nothing, Nothing, lMessages)
            End If
            ' Only subrc decides the result; the message texts are not read.
            Return lSubrc = 0
        End Function

        ''' <summary>
        ''' Removes every entry that matches both the type and the name (ignoring case), so a type's
        ''' list never holds a name twice.
        ''' </summary>
        Private Shared Sub Forget(ByVal iList As OSHistory, ByVal iType As BExObjectType, ByVal iTechName As String)
            iList.RemoveAll(Function(e As OSHistoryEntry) e.ObjectInformation.ObjType = iType AndAlso _
                                String.Equals(e.ObjectInformation.ObjTechName, iTechName, StringComparison.OrdinalIgnoreCase))
        End Sub

        Private Shared Function TitleOr(ByVal iTitle As String, ByVal iDefault As String) As String
            If String.IsNullOrEmpty(iTitle) Then Return iDefault
            Return iTitle
        End Function

        ''' <summary>The objects of that type opened or saved through this provider, newest first.</summary>
        Public Function GetHistory(ByVal iType As BExObjectType) As OSHistory Implements IOSServicesProvider.GetHistory
            Dim lResult As New OSHistory
            ' Returns a new list, so callers can change it without touching mHistory; the entries
            ' themselves are the same objects. An unknown type gives an empty list.
            If mHistory.ContainsKey(iType) Then lResult.AddRange(mHistory(iType))
            Return lResult
        End Function

        ''' <summary>Lists the objects of iTypes (or of iType alone); Nothing on Cancel.</summary>
        Public Function OpenObject(ByVal iType As BExObjectType, ByVal iTypes() As BExObjectType, ByVal iParent As Form, ByVal iTitle As String) As OSOpenResult Implements IOSServicesProvider.OpenObject
            ' With Nothing or no types, only iType is listed.
            If iTypes Is Nothing OrElse iTypes.Length = 0 Then iTypes = New BExObjectType() {iType}
            Dim lTitle As String = TitleOr(iTitle, "Open")
            ' The server is asked for the list before the dialog appears, so any HandleSubRc
            ' message comes first.
            Using lDlg As New OSDialog(OSDialog.DialogMode.Open, lTitle, ListNodes(iTypes, lTitle), "", "")
                ' Anything other than OK returns Nothing and leaves the history unchanged.
                If WADDialogStarter.ShowDialog(lDlg, iParent, Nothing, Nothing) <> DialogResult.OK Then Return Nothing
                Remember(lDlg.Selected)
                Dim lResult As New OSOpenResult
                lResult.SelectedObjectInfo = lDlg.Selected
                Return lResult
            End Using
        End Function

        ''' <summary>Proposes cTechName and cText and, on OK, gives back the chosen ones; the folder (role) may stay empty. Nothing on Cancel.</summary>
        Public Function SaveObjectAsNew(ByVal iType As BExObjectType, ByRef cTechName As String, ByRef cText As String, ByVal iParent As Form, ByVal iTitle As String) As OSSaveAsNewResult Implements IOSServicesProvider.SaveObjectAsNew
            Dim lTitle As String = TitleOr(iTitle, "Save As")
            ' The list lets the dialog notice that a name exists and ask before overwriting it.
            Using lDlg As New OSDialog(OSDialog.DialogMode.Save, lTitle, ListNodes(New BExObjectType() {iType}, lTitle), cTechName, cText)
                If WADDialogStarter.ShowDialog(lDlg, iParent, Nothing, Nothing) <> DialogResult.OK Then Return Nothing
                Dim lResult As New OSSaveAsNewResult
                lResult.ObjectInfo = lDlg.Selected
                ' The chosen name and text go back to the caller through the ByRef parameters.
                cTechName = lDlg.Selected.ObjTechName
                cText = lDlg.Selected.ObjText
                ' The dialog builds the info without a type, so the requested type is set here.
                lResult.ObjectInfo.ObjType = iType
                lResult.ObjectSelectedForOverwrite = lDlg.Overwrite
                ' The role box is trimmed; an empty FolderID means no folder, which
                ' PostProcessSaveAsNew checks.
                lResult.SelectedFolderInfo.FolderID = lDlg.txtFolder.Text.Trim()
                Return lResult
            End Using
        End Function

        ''' <summary>After a save: the object goes into the history, and into its folder (role) on the server when one was chosen.</summary>
        Public Function PostProcessSaveAsNew(ByVal iResult As OSSaveAsNewResult) As OSPostProcSaveAsNewResult Implements IOSServicesProvider.PostProcessSaveAsNew
            ' A new info is built for the history, so the entry doesn't share the result object;
            ' its key becomes the name and AttributeKey is empty.
            Dim lInfo As OSObjectInfo = NewInfo(iResult.ObjectInfo.ObjType, iResult.ObjectInfo.ObjTechName, iResult.ObjectInfo.ObjText)
            Remember(lInfo)
            ' As a structure it starts with both flags False.
            Dim lPost As OSPostProcSaveAsNewResult
            lPost.HistoryEntryUpdated = True
            ' OrElse skips the server when no role was given: an empty FolderID gives True, and
            ' any other value gives RecordInFolder's answer.
            lPost.FolderEntryUpdated = String.IsNullOrEmpty(iResult.SelectedFolderInfo.FolderID) OrElse RecordInFolder(lInfo.ObjType, lInfo.ObjTechName, iResult.SelectedFolderInfo)
            Return lPost
        End Function

        ''' <summary>Asks for the folder (role) and records the object there (on the server) and in the history; Cancel records nothing.</summary>
        Public Sub CreateObjectRefInFolder(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iText As String, ByVal iView As OSFolderView, ByVal iParent As Form, ByVal iTitle As String) Implements IOSServicesProvider.CreateObjectRefInFolder
            ' Folder mode needs no list, so Nothing is passed.
            Using lDlg As New OSDialog(OSDialog.DialogMode.Folder, TitleOr(iTitle, "Publish"), Nothing, iTechName, iText)
                If WADDialogStarter.ShowDialog(lDlg, iParent, Nothing, Nothing) <> DialogResult.OK Then Return
                ' The history is updated before the server call, and RecordInFolder's answer is
                ' not checked. A blank role box is still sent.
                Remember(NewInfo(iType, iTechName, iText))
                Dim lFolder As New OSFolderInfo
                ' FolderObjID stays "", so the server receives an empty node.
                lFolder.FolderID = lDlg.txtFolder.Text.Trim()
                RecordInFolder(iType, iTechName, lFolder)
            End Using
        End Sub

        ''' <summary>
        ''' iConfirm asks first; iShowErrors shows a refusal (the objects still using it, else HandleSubRc);
        ''' iExpertMode changes nothing here. A deleted object leaves
        ''' the history.
        ''' </summary>
        Public Function DeleteObject(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iConfirm As Boolean, ByVal iExpertMode As Boolean, ByVal iShowErrors As Boolean, ByVal iParent As Form, ByVal iTitle As String) As OSDeleteResult Implements IOSServicesProvider.DeleteObject
            Dim lResult As OSDeleteResult
            ' lResult starts as Deleted = False, which is what No returns.
            If iConfirm AndAlso MessageBox.Show(iParent, "Delete " & iTechName & "?", iTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return lResult
            Dim lIn As RZX2.RSZW_IPAR_OBJDELETETable = Nothing
            Dim lOut As RZX2.RSZW_EPAR_OBJDELETETable = Nothing
            Dim lUseList As RZX2.RSZW_USELISTTable = Nothing
            Dim lSubrc As Integer
            ' Fills the three ByRef tables so that a row can be added to the input table.
            CommunicationFactory.RZX2.RZX2_OBJECT_DELETE_CreateTables(lIn, lOut, lUseList)
            Dim lRow As RZX2.RSZW_IPAR_OBJDELETE = lIn.AddNew()
            lRow.OBJID = iTechName
            lRow.OBJTYPE = BExObjectConversions.ObjType2ServerType(iType)
            CommunicationFactory.RZX2.RZX2_OBJECT_DELETE(lSubrc, lIn, lOut, lUseList)
            lResult.Deleted = (lSubrc = 0)
            If lResult.Deleted Then
                ' Every type's list is searched, but Forget also matches the type, so only entries
                ' of iType are removed.
                For Each lList As OSHistory In mHistory.Values
                    Forget(lList, iType, iTechName)
                Next
            ElseIf iShowErrors AndAlso lUseList.Count > 0 Then
                Dim lDialog As New UseListDialog
                lDialog.SetObjectInfo(lRow.OBJTYPE, "", iTechName)
                lDialog.UseList = lUseList
                lDialog.Run()
            ElseIf iShowErrors Then
                Dim lLogged As Boolean
                CommunicationFactory.HandleSubRc(lSubrc, iTitle, lLogged)
            End If
            Return lResult
        End Function

    End Class

End Namespace
