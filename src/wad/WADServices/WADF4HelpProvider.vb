Namespace Global.com.sap.bi.et.wad.WADServices

    Public Class WADF4HelpProvider
        Public Delegate Sub AddDPToItParamsHandler(ByVal iDPNode As XmlElement, ByVal cTParams As Global.com.sap.bi.et.Communication.rrxws.RSWEBPUB_T_PARAMETER, ByRef cKey As String)

        ''' <summary>Adds a data provider element's parameter row to an F4 request and extends its key
        ''' (registered by WADF4BackendServices.init).</summary>
        Public Shared AddDPToItParams As AddDPToItParamsHandler
    End Class

    ''' <summary>One entry of an F4 (value help) list.</summary>
    Public Class F4Help
        Public TechName As String
        Public Description As String
    End Class

End Namespace
