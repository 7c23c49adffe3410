Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.pageobjects

''' <summary>
''' A fresh system folder of the server stand-in, logged on as the given user; the README's "system
''' folder" section gives the files' form. Disposing closes the templates left open.
''' </summary>
Public Class TestSystem
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "wadtest-" & Guid.NewGuid().ToString("N"))

    Public Sub New(Optional ByVal iUser As String = "DEVELOPER", Optional ByVal iSystemXml As String = Nothing)
        Directory.CreateDirectory(Folder)
        If iSystemXml IsNot Nothing Then File.WriteAllText(Path.Combine(Folder, "system.xml"), iSystemXml)
        Environment.SetEnvironmentVariable("WADBACKEND_SYSTEM", Folder)
        LogOnAs(iUser)
    End Sub

    Public Sub LogOnAs(ByVal iUser As String)
        Environment.SetEnvironmentVariable("WADBACKEND_USER", iUser)
        CommunicationFactory.LogOn(False)
    End Sub

    ''' <summary>Drops the server connection, as before the program's first logon.</summary>
    Public Shared Sub Disconnect()
        GetType(CommunicationFactory).GetField("sConnection", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>Writes an object file: iAttributes are the header, iSource goes in as CDATA.</summary>
    Public Sub Put(ByVal iType As String, ByVal iId As String, Optional ByVal iAttributes As String = "", Optional ByVal iSource As String = Nothing, Optional ByVal iChildren As String = "")
        Directory.CreateDirectory(Path.Combine(Folder, iType))
        Dim lSource = If(iSource Is Nothing, "", "<source><![CDATA[" & iSource & "]]></source>")
        File.WriteAllText(Path.Combine(Folder, iType, iId & ".xml"), "<object " & iAttributes & ">" & lSource & iChildren & "</object>")
    End Sub

    ''' <summary>The stored object file, Nothing when the object is not on the server.</summary>
    Public Function Stored(ByVal iType As String, ByVal iId As String) As XmlElement
        Dim lFile = Path.Combine(Folder, iType, iId & ".xml")
        If Not File.Exists(lFile) Then Return Nothing
        Dim lDoc As New XmlDocument
        lDoc.Load(lFile)
        Return lDoc.DocumentElement
    End Function

    ''' <summary>The locks held on the server, each as TYPE/ID/USER/MODE.</summary>
    Public Function Locks() As List(Of String)
        Return Rows("locks.xml", "lock", "type", "id", "user", "mode")
    End Function

    ''' <summary>The role references kept on the server, each as TYPE/ID/ROLE/NODE.</summary>
    Public Function RoleRefs() As List(Of String)
        Return Rows("roles.xml", "ref", "type", "id", "role", "node")
    End Function

    Private Function Rows(ByVal iFile As String, ByVal iElement As String, ByVal ParamArray iAttributes() As String) As List(Of String)
        Dim lRows As New List(Of String)
        Dim lFile = TempFile(iFile)
        If Not File.Exists(lFile) Then Return lRows
        Dim lDoc As New XmlDocument
        lDoc.Load(lFile)
        For Each lRow As XmlElement In lDoc.DocumentElement.SelectNodes(iElement)
            lRows.Add(String.Join("/", Array.ConvertAll(iAttributes, Function(ByVal iName As String) lRow.GetAttribute(iName))))
        Next
        Return lRows
    End Function

    Public Function TempFile(ByVal iName As String) As String
        Return Path.Combine(Folder, iName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each lTemplate In WebTemplateFactory.AllTemplates
            WebTemplateFactory.CloseTemplate(lTemplate)
        Next
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
