Imports com.sap.bi.et.common.BExObjects

Namespace Global.com.sap.bi.et.BExOpenSaveServices

    Public Enum OSDataProvType
        R3
    End Enum

    Public Enum OSFolderView
        selection
    End Enum

    ''' <summary>The open/save service of the program: one dialog for opening, saving, publishing and deleting server objects.</summary>
    Public Interface IOSServicesProvider
        Function GetHistory(ByVal iType As BExObjectType) As OSHistory
        Function OpenObject(ByVal iType As BExObjectType, ByVal iTypes() As BExObjectType, ByVal iParent As Form, ByVal iTitle As String) As OSOpenResult
        Function SaveObjectAsNew(ByVal iType As BExObjectType, ByRef cTechName As String, ByRef cText As String, ByVal iParent As Form, ByVal iTitle As String) As OSSaveAsNewResult
        Function PostProcessSaveAsNew(ByVal iResult As OSSaveAsNewResult) As OSPostProcSaveAsNewResult
        Sub CreateObjectRefInFolder(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iText As String, ByVal iView As OSFolderView, ByVal iParent As Form, ByVal iTitle As String)
        Function DeleteObject(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iConfirm As Boolean, ByVal iExpertMode As Boolean, ByVal iShowErrors As Boolean, ByVal iParent As Form, ByVal iTitle As String) As OSDeleteResult
    End Interface

    Public Class OSServicesFactory
        Private Shared sProvider As IOSServicesProvider

        ''' <summary>There is one provider, the server's (R3); it is created once per process.</summary>
        Public Shared Function GetOpenSaveServicesProvider(ByVal iType As OSDataProvType) As IOSServicesProvider
            If sProvider Is Nothing Then sProvider = New OSR3Provider()
            Return sProvider
        End Function
    End Class

    Public Class OSObjectInfo
        Public ObjTechName As String = ""
        Public ObjText As String = ""
        Public ObjKey As String = ""
        ''' <summary>A query's or view's InfoProvider.</summary>
        Public AttributeKey As String = ""
        Public Property ObjType As BExObjectType
    End Class

    ''' <summary>FolderID is the role, FolderObjID the node in it.</summary>
    Public Class OSFolderInfo
        Public FolderID As String = ""
        Public FolderViewID As String = ""
        Public FolderObjID As String = ""
    End Class

    Public Class OSHistoryEntry
        Public ObjectInformation As OSObjectInfo
        Public Sub New(ByVal iInfo As OSObjectInfo)
            ObjectInformation = iInfo
        End Sub
    End Class

    ''' <summary>History entries, newest first.</summary>
    Public Class OSHistory
        Inherits List(Of OSHistoryEntry)
    End Class

    Public Class OSOpenResult
        Public SelectedObjectInfo As New OSObjectInfo
    End Class

    Public Class OSSaveAsNewResult
        Public ObjectInfo As New OSObjectInfo
        Public SelectedFolderInfo As New OSFolderInfo
        Public ObjectSelectedForOverwrite As Boolean
    End Class

    ' Structures: callers read them after a Catch that left them unassigned (False, not an exception).
    Public Structure OSPostProcSaveAsNewResult
        Public HistoryEntryUpdated As Boolean
        Public FolderEntryUpdated As Boolean
    End Structure

    Public Structure OSDeleteResult
        Public Deleted As Boolean
    End Structure

End Namespace
