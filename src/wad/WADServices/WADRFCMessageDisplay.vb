Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.Communication

Namespace Global.com.sap.bi.et.wad.WADServices

    ''' <summary>Shows what a server call answered: its error rows (types E, A, X) in one message box,
    ''' its error or warning on the status bar; the other rows are logged.</summary>
    Public Class WADRFCMessageDisplay

        ''' <summary>Takes the message table of any function group (RZX2, RSWAD, RSOBJS_RFC_INTERFACE).
        ''' A row's text is its MESSAGE, else its class, number and variables.</summary>
        Public Shared Sub processRFCResult(ByVal iMessages As IEnumerable(Of BicsMessage), ByVal iSubRc As Integer, ByVal iMsgOrClass As String, ByVal iFm As String)
            Dim lErrors As New List(Of String)
            Dim lWarning As String = Nothing
            If iMessages Is Nothing Then Return
            For Each lMessage As BicsMessage In iMessages
                Dim lText As String = lMessage.MESSAGE
                If String.IsNullOrEmpty(lText) Then lText = (lMessage.MSGID & " " & lMessage.MSGNO & " " & String.Join(" ", lMessage.MSGV1, lMessage.MSGV2, lMessage.MSGV3, lMessage.MSGV4)).Trim
                Log.Push(iFm & " " & lMessage.MSGTY & ": " & lText)
                Select Case If(lMessage.MSGTY, "").Trim.ToUpperInvariant
                    Case "E", "A", "X"
                        lErrors.Add(lText)
                    Case "W"
                        lWarning = lText
                End Select
            Next
            If lErrors.Count > 0 Then
                BExSBMgr.SetStatusBar(BExSBMsg.EnumBEXSBState.ERR, lErrors(0))
                Message.[Error](iFm, String.Join(vbNewLine, lErrors.ToArray))
            ElseIf lWarning IsNot Nothing Then
                BExSBMgr.SetStatusBar(BExSBMsg.EnumBEXSBState.WARN, lWarning)
            End If
        End Sub

        ''' <summary>Logs the failed call and makes subrc nonzero: 99 (call failed) unless the server already set one.</summary>
        Public Shared Function ProcessRFCException(ByVal iEx As Exception, ByRef cSubRc As Integer, ByVal iFm As String) As Integer
            Log.Trace.Exception(iEx, iFm)
            If cSubRc = 0 Then cSubRc = 99
            Return cSubRc
        End Function

    End Class

End Namespace
