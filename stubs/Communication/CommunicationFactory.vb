' Stands in for the BI server's RFC client runtime: the logon to a server and the function-group
' objects. The "server" is a folder on this machine (see Repository.vb).
Namespace com.sap.bi.et.Communication

    ''' <summary>
    ''' Entry point to the server stand-in. LogOn connects without a dialog to the system folder named
    ''' by WADBACKEND_SYSTEM (default: temp folder/wadbackend-system) as the user named by
    ''' WADBACKEND_USER (default DEVELOPER); both are read again at each LogOn.
    ''' </summary>
    Public Class CommunicationFactory
        Private Shared sConnection As BExSAPConnection
        Private Shared ReadOnly sRZX0 As New Global.com.sap.bi.et.Communication.RZX0
        Private Shared ReadOnly sRZX2 As New Global.com.sap.bi.et.Communication.RZX2
        Private Shared ReadOnly sRSWAD As New Global.com.sap.bi.et.Communication.RSWAD
        Private Shared ReadOnly sRSAH As New Global.com.sap.bi.et.Communication.RSAH
        Private Shared ReadOnly sRSOBJS As New Global.com.sap.bi.et.Communication.RSOBJS_RFC_INTERFACE

        Public Shared Function LogOn(ByVal iSilent As Boolean) As BExSAPConnection
            Dim lFolder As String = Environment.GetEnvironmentVariable("WADBACKEND_SYSTEM")
            If String.IsNullOrEmpty(lFolder) Then lFolder = Path.Combine(Path.GetTempPath(), "wadbackend-system")
            Dim lUser As String = Environment.GetEnvironmentVariable("WADBACKEND_USER")
            If String.IsNullOrEmpty(lUser) Then lUser = "DEVELOPER"
            Directory.CreateDirectory(lFolder)
            sConnection = New BExSAPConnection(lFolder, lUser.ToUpperInvariant())
            Return sConnection
        End Function

        Public Shared Function LogOn(ByVal iParentWindow As IntPtr, ByVal iSilent As Boolean) As BExSAPConnection
            Return LogOn(iSilent)
        End Function

        Public Shared ReadOnly Property Connected As Boolean
            Get
                Return sConnection IsNot Nothing
            End Get
        End Property

        Public Shared ReadOnly Property SAPConnection As BExSAPConnection
            Get
                Return sConnection
            End Get
        End Property

        ''' <summary>On a nonzero subrc: records the failure (trace and standard error) and sets eMessageLogged.</summary>
        Public Shared Sub HandleSubRc(ByVal iSubRc As Integer, ByVal iTitle As String, ByRef eMessageLogged As Boolean)
            If iSubRc = 0 Then Return
            Dim lText As String = iTitle & ": server call failed with subrc " & iSubRc
            Diagnostics.Trace.WriteLine(lText)
            Console.Error.WriteLine(lText)
            eMessageLogged = True
        End Sub

        Public Shared ReadOnly Property RZX0 As Global.com.sap.bi.et.Communication.RZX0
            Get
                Return sRZX0
            End Get
        End Property

        Public Shared ReadOnly Property RZX2 As Global.com.sap.bi.et.Communication.RZX2
            Get
                Return sRZX2
            End Get
        End Property

        Public Shared ReadOnly Property RSWAD As Global.com.sap.bi.et.Communication.RSWAD
            Get
                Return sRSWAD
            End Get
        End Property

        Public Shared ReadOnly Property RSAH As Global.com.sap.bi.et.Communication.RSAH
            Get
                Return sRSAH
            End Get
        End Property

        Public Shared ReadOnly Property RSOBJS_RFC_INTERFACE As Global.com.sap.bi.et.Communication.RSOBJS_RFC_INTERFACE
            Get
                Return sRSOBJS
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The connection to the system folder. System id, language, logical system, server version,
    ''' Unicode flag and base URL come from the folder's system.xml, with plain defaults.
    ''' </summary>
    Public Class BExSAPConnection
        Public ReadOnly BWSystem As String
        Public ReadOnly BWLanguage As String
        Public ReadOnly BWUser As String
        Public ReadOnly BWLogSystemName As String
        Public ReadOnly ServerVersion As String
        Public ReadOnly isUnicodeABAPStack As Boolean
        Friend ReadOnly SystemFolder As String
        Public ReadOnly BaseUrl As String
        Friend ReadOnly Settings As XmlElement

        Friend Sub New(ByVal iFolder As String, ByVal iUser As String)
            SystemFolder = iFolder
            BWUser = iUser
            Dim lDoc As New XmlDocument
            Dim lFile As String = Path.Combine(iFolder, "system.xml")
            If File.Exists(lFile) Then lDoc.Load(lFile) Else lDoc.LoadXml("<system/>")
            Settings = lDoc.DocumentElement
            BWSystem = Setting("id", "BWD")
            BWLanguage = Setting("language", "EN")
            BWLogSystemName = Setting("logsys", BWSystem & "CLNT001")
            ServerVersion = Setting("version", "70015")
            isUnicodeABAPStack = Not Setting("unicode", "true").Equals("false", StringComparison.OrdinalIgnoreCase)
            BaseUrl = Setting("baseurl", "http://127.0.0.1:8000").TrimEnd("/"c)
        End Sub

        Private Function Setting(ByVal iName As String, ByVal iDefault As String) As String
            Return If(Settings.HasAttribute(iName), Settings.GetAttribute(iName), iDefault)
        End Function

        Public ReadOnly Property TraceInfoStringShort As String
            Get
                Return BWSystem & "/" & BWUser & "/" & BWLanguage
            End Get
        End Property
    End Class

    ''' <summary>A failure of the communication with the server.</summary>
    Public Class CommunicationError
        Inherits Exception

        Public Sub New(ByVal iMessage As String)
            MyBase.New(iMessage)
        End Sub
    End Class

End Namespace
