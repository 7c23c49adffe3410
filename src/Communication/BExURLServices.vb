' URL services of the program; the browser start in it (LaunchWebBrowser) is a plain stand-in that records the URL.
Imports com.sap.bi.et.common.BExObjects

Namespace Global.com.sap.bi.et.Communication

    Public Enum BExTopic
        WAD_HELP_TOPIC
    End Enum

    ''' <summary>URLs of the server's web runtime and documentation, and the browser start.</summary>
    Public Class BExURLServices
        Private Shared sLastLaunchedUrl As String

        ''' <summary>The URL the last browser start was given (the browser start is a stand-in).</summary>
        Public Shared ReadOnly Property LastLaunchedUrl As String
            Get
                Return sLastLaunchedUrl
            End Get
        End Property

        ''' <summary>Stand-in for starting a web browser: records the URL and reports success.</summary>
        Public Shared Function LaunchWebBrowser(ByVal iUrl As String, ByVal iMode As Integer) As Boolean
            sLastLaunchedUrl = iUrl
            Return True
        End Function

        ''' <summary>The documentation page of a topic (and object, when given) in the connection's language,
        ''' under the system's base URL.</summary>
        Public Shared Function GetDocuUrl(ByVal iTopic As BExTopic, ByVal iObject As String, ByVal cMessages As RSWAD.BICS_PROV_T_MESSAGE) As String
            Dim lConnection As BExSAPConnection = CommunicationFactory.SAPConnection
            Return lConnection.BaseUrl & "/bi/docu?TOPIC=" & iTopic.ToString & If(String.IsNullOrEmpty(iObject), "", "&OBJECT=" & Uri.EscapeDataString(iObject)) & _
                "&LANGUAGE=" & lConnection.BWLanguage
        End Function

        ''' <summary>The start URL of a template, query or query view through RSWAD_URL_GET (iInfoProvider: a query's
        ''' InfoProvider, empty for the stored one). A failure gives subrc, the first message's text and "".</summary>
        Public Shared Function ConstructStartURL(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iInfoProvider As String, ByRef eSubRc As Integer, ByRef eMessage As String, ByVal cMessages As RSWAD.BICS_PROV_T_MESSAGE) As String
            Dim lUrl As String = ""
            If cMessages Is Nothing Then cMessages = New RSWAD.BICS_PROV_T_MESSAGE
            Dim lFirst As Integer = cMessages.Count
            CommunicationFactory.RSWAD.RSWAD_URL_GET(BExObjectConversions.ObjType2ServerType(iType), iTechName, iInfoProvider, lUrl, eSubRc, cMessages)
            eMessage = If(eSubRc <> 0 AndAlso cMessages.Count > lFirst, cMessages(lFirst).MESSAGE, "")
            Return lUrl
        End Function

        ''' <summary>Opens the object's start URL in the browser; a URL the server can't give throws CommunicationError.</summary>
        Public Shared Function LaunchObjectInBrowser(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iInfoProvider As String, ByVal iMode As Integer, ByVal iMessage As String, ByVal cMessages As RSWAD.BICS_PROV_T_MESSAGE) As Boolean
            Dim lSubRc As Integer
            Dim lUrl As String = ConstructStartURL(iType, iTechName, iInfoProvider, lSubRc, iMessage, cMessages)
            If lSubRc <> 0 Then Throw New CommunicationError("RSWAD_URL_GET " & iTechName & ": " & iMessage)
            Return LaunchWebBrowser(lUrl, iMode)
        End Function
    End Class

End Namespace
