' Carries the identity and target location of a web template to be saved, and maps them to and
' from the open/save service's OSSaveAsNewResult. Each constructor fills a different subset of
' fields, and fields it skips keep their initializers, so Text stays "Select Template For Upload"
' and Overwrite stays True unless set. ToOSSaveAsNewResult reverses the OSSaveAsNewResult
' constructor and turns Nothing strings into empty strings. CatalogPath and SaveAS are held but
' are not written to the service result and are not shown by ToString.
Option Strict On
Option Explicit On 

''' <summary>
''' Enthält die zu sichernden WebTemplateInfos
''' </summary>
<Serializable()> Public Class WADObjectSaveContext

    Friend ObjType As String
    Friend SaveAS As Boolean
    Public TechName As String
    Public Text As String = "Select Template For Upload"
    Friend Role As String
    Friend RoleViewID As String
    Friend CatalogPath As String
    Friend Node As String
    Friend Overwrite As Boolean = True

    ''' <summary>
    ''' Fixes the object type to "HT" and turns a Nothing role, text or node into an empty string,
    ''' while the technical name is kept as passed.
    ''' </summary>
    Public Sub New(ByVal iTechName As String, _
                   ByVal iText As String, _
                   ByVal iRole As String, _
                   ByVal iNode As String, _
                   ByVal iOverwrite As Boolean)
        Me.ObjType = "HT"
        Me.TechName = iTechName
        Me.Role = iRole
        If Me.Role Is Nothing Then Me.Role = ""
        Me.Text = iText
        If Me.Text Is Nothing Then Me.Text = ""
        Me.Node = iNode
        If Me.Node Is Nothing Then Me.Node = ""
        Me.Overwrite = iOverwrite
    End Sub

    Public Sub New(ByVal piSaveResult As com.sap.bi.et.BExOpenSaveServices.OSSaveAsNewResult)
        With piSaveResult
            Me.ObjType = com.sap.bi.et.common.BExObjects.BExObjectConversions.ObjType2ObjTypeString(.ObjectInfo.ObjType)
            Me.TechName = .ObjectInfo.ObjKey
            ' Falls back to the technical name when the key is empty or Nothing, because a VB
            ' string comparison treats Nothing as ""; for example, ObjKey "" with ObjTechName
            ' "ZT1" gives TechName "ZT1".
            If Me.TechName = "" Then Me.TechName = .ObjectInfo.ObjTechName
            Me.Role = .SelectedFolderInfo.FolderID
            If Me.Role Is Nothing Then Me.Role = ""
            Me.RoleViewID = .SelectedFolderInfo.FolderViewID
            ' "= Nothing" also matches an empty string here, so both cases end as "".
            If Me.RoleViewID = Nothing Then Me.RoleViewID = ""
            Me.Text = .ObjectInfo.ObjText
            If Me.Text Is Nothing Then Me.Text = ""
            Me.Node = .SelectedFolderInfo.FolderObjID
            If Me.Node Is Nothing Then Me.Node = ""
            Me.Overwrite = .ObjectSelectedForOverwrite
        End With
    End Sub

    ''' <summary>
    ''' Leaves ObjType, Node and RoleViewID as Nothing, and stores the portal role path in Role.
    ''' </summary>
    Public Sub New(ByVal iTechName As String, _
                   ByVal iText As String, _
                   ByVal iPortalRolePath As String, _
                   ByVal iPortalCatalogPath As String)

        Me.TechName = iTechName
        Me.Text = iText
        Me.Role = iPortalRolePath
        Me.CatalogPath = iPortalCatalogPath
    End Sub

    Public Sub New(ByVal iObjType As String, ByVal iTechName As String, ByVal iText As String, _
                   ByVal iRole As String, ByVal iNode As String, ByVal iOverwrite As Boolean)
        Me.ObjType = iObjType
        Me.TechName = iTechName
        Me.Role = iRole
        Me.Text = iText
        Me.Node = iNode
        Me.Overwrite = iOverwrite
    End Sub

    ''' <summary>
    ''' Only the technical name is taken from the template, and the assertion expects BEknown to be
    ''' True.
    ''' </summary>
    Public Sub New(ByVal iWebTemplate As com.sap.bi.et.wad.wadconst.IWebTemplate)
        com.sap.bi.et.common.appl.Log.Debug.Assert(iWebTemplate.BEknown, "No information provided", "")
        Me.TechName = iWebTemplate.TechName
        Me.Overwrite = True
        Me.SaveAS = False
    End Sub

    ''' <summary>
    ''' Sets only the location, so TechName and ObjType stay Nothing.
    ''' </summary>
    Public Sub New(ByVal iRole As String, ByVal iNode As String)
        Me.Role = iRole
        Me.Node = iNode
    End Sub

    Public Overrides Function ToString() As String
        Return "ObjType=" & ObjType & " TechName=" & TechName & " Text=" & Text & " Role=" & Role & " Node=" & Node & " Overwrite=" & Overwrite.ToString
    End Function

    ''' <summary>
    ''' Writes TechName into both ObjKey and ObjTechName, so a round trip through the
    ''' OSSaveAsNewResult constructor yields the same TechName; each Nothing string becomes "".
    ''' </summary>
    Public Function ToOSSaveAsNewResult() As com.sap.bi.et.BExOpenSaveServices.OSSaveAsNewResult
        Dim lSaveAsNewResult As New com.sap.bi.et.BExOpenSaveServices.OSSaveAsNewResult
        With lSaveAsNewResult
            .ObjectInfo.ObjType = com.sap.bi.et.common.BExObjects.BExObjectConversions.ObjTypeString2ObjectType(Me.ObjType)
            .ObjectInfo.ObjKey = Me.TechName
            .ObjectInfo.ObjTechName = Me.TechName
            If Me.Role Is Nothing Then
                .SelectedFolderInfo.FolderID = ""
            Else
                .SelectedFolderInfo.FolderID = Me.Role
            End If
            If Me.RoleViewID Is Nothing Then
                .SelectedFolderInfo.FolderViewID = ""
            Else
                .SelectedFolderInfo.FolderViewID = Me.RoleViewID
            End If
            If Me.Text Is Nothing Then
                .ObjectInfo.ObjText = ""
            Else
                .ObjectInfo.ObjText = Me.Text
            End If
            If Me.Node Is Nothing Then
                .SelectedFolderInfo.FolderObjID = ""
            Else
                .SelectedFolderInfo.FolderObjID = Me.Node
            End If
            .ObjectSelectedForOverwrite = Me.Overwrite
        End With
        Return lSaveAsNewResult
    End Function

    Public Function GetTechName() As String
        Return Me.TechName
    End Function


End Class
