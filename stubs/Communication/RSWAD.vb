' Stands in for the BI server's function group RSWAD: template services, start URLs, and the
' server-side validation, text alignment and planning-function checks of templates.
Namespace com.sap.bi.et.Communication

    Public Class RSWAD

        Public Class BICS_PROV_S_MESSAGE
            Inherits BicsMessage
        End Class

        Public Class BICS_PROV_T_MESSAGE
            Inherits RfcTable(Of BICS_PROV_S_MESSAGE)
        End Class

        Public Class RSZWMD_X_ITEMPARAM
            Public PARAMNAME, PARAMTYPE, VALUE, MDITEMNAME As String
        End Class

        Public Class RSWEBPUB_S_PARAMETER
            Public PARAMETER, VALUE As String
        End Class

        Public Class RSWEBPUB_T_PARAMETER
            Inherits RfcTable(Of RSWEBPUB_S_PARAMETER)
        End Class

        Public Class RSWEBPUB_S_ATR_F4
        End Class

        Public Class RSWEBPUB_T_ATR_F4
            Inherits RfcTable(Of RSWEBPUB_S_ATR_F4)
        End Class

        Public Class W3HTML
            Public LINE As String
        End Class

        Public Class RRXW3THTML
            Inherits RfcTable(Of W3HTML)
        End Class

        Private Const cNoMessages As String = "<messages/>"

        ''' <summary>On a non-Unicode system: Base64 of the UTF-8 bytes (the rule of WADHTMLEntities).</summary>
        Private Shared Function EncodeIfRequired(ByVal iText As String) As String
            If iText Is Nothing OrElse CommunicationFactory.SAPConnection.isUnicodeABAPStack Then Return iText
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(iText))
        End Function

        ''' <summary>
        ''' Actions (positions: action, status, param1, param2, name, out class, out result, out subrc,
        ''' out eParam, messages): DETERMINE_MEMBER_TYPE (member in param1, query in name; result
        ''' CHARACTERISTIC or STRUCTURE from the query's file, "" for an unknown member: a server string is never null);
        ''' GET_QUERY_FROM_VIEW (view in name; its query in result); GET_LAUNCH_URL (template in name;
        ''' start URL in eParam); CONVERT_RTFM(_BASE64) (param1 handed back in result); START_MODELER,
        ''' START_WIZARD (subrc 0). Unknown objects and actions give subrc 4 and a message.
        ''' </summary>
        Public Sub RSWAD_TEMPLATE_SERVICES(ByVal iAction As String, ByVal iStatus As String, ByVal iParam1 As String, ByVal iParam2 As String,
                                           ByVal iName As String, ByRef eClass As String, ByRef eResult As String, ByRef eSubrc As Integer,
                                           ByRef eParam As String, ByRef eMessages As BICS_PROV_T_MESSAGE)
            Repository.Ensure(eMessages).Clear()
            eClass = ""
            eSubrc = 0
            Select Case iAction
                Case "DETERMINE_MEMBER_TYPE"
                    Dim lQuery As XmlElement = Repository.Load("QU", iName)
                    If lQuery Is Nothing Then
                        eSubrc = 4
                        Repository.AddMessage(eMessages, "001", "QU &1 does not exist", iName)
                        Return
                    End If
                    Dim lMember As String = Text.RegularExpressions.Regex.Replace(If(iParam1, ""), "<[^>]*>", "").Trim()
                    eResult = ""
                    For Each lKind As String In {"characteristic", "structure"}
                        For Each lNode As XmlElement In lQuery.SelectNodes(lKind)
                            If lNode.InnerText.Trim() = lMember Then eResult = EncodeIfRequired(lKind.ToUpperInvariant())
                        Next
                    Next
                Case "GET_QUERY_FROM_VIEW"
                    Dim lView As XmlElement = Repository.Load("VWQV", iName)
                    If lView Is Nothing Then
                        eSubrc = 4
                        Repository.AddMessage(eMessages, "001", "VWQV &1 does not exist", iName)
                    Else
                        eResult = lView.GetAttribute("query")
                    End If
                Case "GET_LAUNCH_URL"
                    RSWAD_URL_GET("BTMP", iName, "", eParam, eSubrc, eMessages)
                Case "CONVERT_RTFM", "CONVERT_RTFM_BASE64"
                    ' Runtime-format conversion needs the server's runtime: the source is handed back.
                    eResult = iParam1
                Case "START_MODELER", "START_WIZARD"
                Case Else
                    eSubrc = 4
                    Repository.AddMessage(eMessages, "005", "Unknown action &1", iAction)
            End Select
        End Sub

        ''' <summary>
        ''' The start URL of a stored template (BTMP), query (QU) or query view (VWQV) from the system's
        ''' base URL: base/bi/run?TEMPLATE=ID, base/bi/run?QUERY=ID&amp;INFOPROVIDER=IP (iInfoProvider, else
        ''' the query's stored one), base/bi/run?QUERYVIEW=ID. An unknown type or object gives subrc 4,
        ''' a message row and an empty URL.
        ''' </summary>
        Public Sub RSWAD_URL_GET(ByVal iObjType As String, ByVal iObjName As String, ByVal iInfoProvider As String, ByRef eUrl As String,
                                 ByRef eSubrc As Integer, ByRef eMessages As BICS_PROV_T_MESSAGE)
            Repository.Ensure(eMessages)
            Dim lObject As XmlElement = Nothing
            If iObjType = "BTMP" OrElse iObjType = "QU" OrElse iObjType = "VWQV" Then lObject = Repository.Load(iObjType, iObjName)
            eUrl = ""
            If lObject Is Nothing Then
                eSubrc = 4
                Repository.AddMessage(eMessages, "001", iObjType & " &1 does not exist", iObjName)
                Return
            End If
            Dim lRun As String = CommunicationFactory.SAPConnection.BaseUrl & "/bi/run?"
            Select Case iObjType
                Case "BTMP"
                    eUrl = lRun & "TEMPLATE=" & Uri.EscapeDataString(iObjName)
                Case "QU"
                    Dim lProvider As String = If(String.IsNullOrEmpty(iInfoProvider), lObject.GetAttribute("infoprovider"), iInfoProvider)
                    eUrl = lRun & "QUERY=" & Uri.EscapeDataString(iObjName) & "&INFOPROVIDER=" & Uri.EscapeDataString(lProvider)
                Case Else
                    eUrl = lRun & "QUERYVIEW=" & Uri.EscapeDataString(iObjName)
            End Select
            eSubrc = 0
        End Sub

        ''' <summary>
        ''' Validation (BTMP_VALIDATE) and text alignment (BTMP_ALIGNTEXTS) need the server's metadata:
        ''' an empty message list comes back (Base64 on a non-Unicode system), and for the alignment the
        ''' template XML is handed back unchanged as the result. Like the template services, they work on
        ''' a stored template: an unknown one gives subrc 4 and a message.
        ''' </summary>
        Public Sub RSWAD_WEBPUB_CALL_SERVICE(ByVal iCategory As String, ByVal iParam2 As String, ByVal iParam3 As String, ByVal iParam4 As String,
                                             ByVal iTemplateXml As String, ByVal iTechName As String, ByRef eClass As String, ByRef eMessagesXml As String,
                                             ByRef eResult As String, ByRef eSubrc As Integer, ByRef eMessages As BICS_PROV_T_MESSAGE)
            Repository.Ensure(eMessages)
            eClass = ""
            eSubrc = 0
            eResult = ""
            eMessagesXml = EncodeIfRequired(cNoMessages)
            If iCategory <> "BTMP_VALIDATE" AndAlso iCategory <> "BTMP_ALIGNTEXTS" Then
                eSubrc = 4
                Repository.AddMessage(eMessages, "005", "Unknown category &1", iCategory)
                Return
            End If
            If Repository.Load("BTMP", iTechName) Is Nothing Then
                eSubrc = 4
                Repository.AddMessage(eMessages, "001", "BTMP &1 does not exist", iTechName)
                Return
            End If
            If iCategory = "BTMP_ALIGNTEXTS" Then eResult = iTemplateXml
        End Sub

        ''' <summary>
        ''' Planning-function checks (category V) and text alignment (T) need the server's planning
        ''' functions: an empty message list, no results, and for T the command XML handed back as the HTML.
        ''' </summary>
        Public Sub RSWAD_PF_WEBPUBGETVH(ByVal iDocumentXml As String, ByVal iCommandXml As String, ByVal iItemParam As RSZWMD_X_ITEMPARAM,
                                        ByVal iParam4 As String, ByVal iCategory As String, ByVal iTechName As String, ByRef eResultsXml As String,
                                        ByRef eMessagesXml As String, ByRef eHtml As String, ByRef eSubrc As Integer, ByVal iParameters As RSWEBPUB_T_PARAMETER,
                                        ByVal iAttributes As RSWEBPUB_T_ATR_F4, ByVal iHtml As RRXW3THTML, ByRef eMessages As BICS_PROV_T_MESSAGE)
            eResultsXml = ""
            eMessagesXml = cNoMessages
            eSubrc = 0
            eHtml = If(iCategory = "T", iCommandXml, "")
        End Sub

    End Class

End Namespace
