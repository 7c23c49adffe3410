Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.WADBackend
Imports com.sap.bi.et.wad.pageobjects

''' <summary>
''' Does the host program's part and no more: logs on to the server stand-in, uploads the template
''' file named on the command line, loads it, changes its text, saves it, downloads it to a second
''' file and closes it, printing what each step returned.
''' </summary>
Module Example

    Function Main(ByVal iArgs() As String) As Integer
        If iArgs.Length < 2 Then
            Console.WriteLine("usage: example.exe TEMPLATE_FILE DOWNLOAD_FILE [TECHNAME]")
            Return 2
        End If
        Dim lName As String = If(iArgs.Length > 2, iArgs(2), "EXAMPLE_TEMPLATE")

        CommunicationFactory.LogOn(False)
        Console.WriteLine("logon: " & CommunicationFactory.Connected & " as " & CommunicationFactory.SAPConnection.BWUser)

        Dim lUploaded As Boolean = WADBackendTemplateServices.UploadTemplate(iArgs(0), New WADObjectSaveContext(lName, "Uploaded by the example", "", "", True))
        Console.WriteLine("upload " & lName & ": " & lUploaded)

        Dim lTemplate = WADBackendTemplateServices.LoadTemplateBW(lName, "E", WebTemplateFactory.DefInstance, "")
        If lTemplate Is Nothing Then
            Console.WriteLine("load: failed")
            Return 1
        End If
        Console.WriteLine("load: text '" & lTemplate.TxtLG & "', owner " & lTemplate.Owner)

        lTemplate.UpdateTemplateTextAndName(lName, "Changed by the example")
        Console.WriteLine("save: " & WADBackendTemplateServices.SaveTemplate(lTemplate, New WADObjectSaveContext(lTemplate), "E"))

        Console.WriteLine("download to " & iArgs(1) & ": " & WADBackendTemplateServices.DownloadTemplate(lName, iArgs(1)))

        WADBackendTemplateServices.CloseTemplate(lTemplate)
        Console.WriteLine("closed")
        Return 0
    End Function

End Module
