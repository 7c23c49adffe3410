' Holds the name, template, title, description, portal role and catalog paths and code link of a
' web template being saved to the portal; the constructor stores each argument as given, without
' replacing Nothing.
Option Strict On
Option Explicit On 


''' <summary>
''' Enthält die zu sichernden WebTemplateInfos
''' </summary>
<Serializable()> Public Class WADTemplatePortalSaveContext

    Friend SaveAS As Boolean
    Public Name As String
    Public TemplateTechName As String
    Friend Title As String
    Friend Description As String
    Friend PortalRolePath As String
    Friend CatalogPath As String
    Friend Codelink As String
    Friend Overwrite As Boolean = True

    ''' <summary>
    ''' SaveAS is never set here and stays False, while Overwrite keeps its initializer True.
    ''' </summary>
    Public Sub New(ByVal iName As String, _
                   ByVal iTemplateName As String, _
                   ByVal iText As String, _
                   ByVal iPortalRolePath As String, _
                   ByVal iPortalCatalogPath As String, _
                   ByVal iDescription As String, _
                   ByVal iCodelink As String)
        Me.Name = iName
        Me.TemplateTechName = iTemplateName
        Me.Title = iText
        Me.PortalRolePath = iPortalRolePath
        Me.CatalogPath = iPortalCatalogPath
        Me.Codelink = iCodelink
        Me.Description = iDescription
    End Sub

    ''' <summary>
    ''' Description and Codelink are left out, and a Nothing field prints as nothing after its
    ''' label.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Name=" & Name & " TechName=" & TemplateTechName & " Title=" & Title & " PRP=" & PortalRolePath & " CP=" & CatalogPath & " Overwrite=" & Overwrite.ToString
    End Function

End Class
