Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.Communication

Namespace Global.com.sap.bi.et.wad.WADServices

    ''' <summary>Shows what a server call answered: its error rows (types E, A, X) in one message box,
    ''' its error or warning on the status bar; the other rows are logged.</summary>
    Public Class WADRFCMessageDisplay

        Public Shared Sub processRFCResult(ByVal iMessages As RZX2.BICS_PROV_T_MESSAGE, ByVal iSubRc As Integer, ByVal iMsgOrClass As String, ByVal iFm As String)
            Dim lRows As New List(Of String())
            If iMessages IsNot Nothing Then
                For Each m As RZX2.BICS_PROV_S_MESSAGE In iMessages
                    lRows.Add(New String() {m.MSGTY, m.MSGID, m.MSGNO, m.MSGV1, m.MSGV2, m.MSGV3, m.MSGV4, m.MESSAGE})
                Next
            End If
            Show(lRows, iFm)
        End Sub

        Public Shared Sub processRFCResult(ByVal iMessages As RSWAD.BICS_PROV_T_MESSAGE, ByVal iSubRc As Integer, ByVal iMsgOrClass As String, ByVal iFm As String)
            Dim lRows As New List(Of String())
            If iMessages IsNot Nothing Then
                For Each m As RSWAD.BICS_PROV_S_MESSAGE In iMessages
                    lRows.Add(New String() {m.MSGTY, m.MSGID, m.MSGNO, m.MSGV1, m.MSGV2, m.MSGV3, m.MSGV4, m.MESSAGE})
                Next
            End If
            Show(lRows, iFm)
        End Sub

        Public Shared Sub processRFCResult(ByVal iMessages As RSOBJS_RFC_INTERFACE.BICS_PROV_T_MESSAGE, ByVal iSubRc As Integer, ByVal iMsgOrClass As String, ByVal iFm As String)
            Dim lRows As New List(Of String())
            If iMessages IsNot Nothing Then
                For Each m As RSOBJS_RFC_INTERFACE.BICS_PROV_S_MESSAGE In iMessages
                    lRows.Add(New String() {m.MSGTY, m.MSGID, m.MSGNO, m.MSGV1, m.MSGV2, m.MSGV3, m.MSGV4, m.MESSAGE})
                Next
            End If
            Show(lRows, iFm)
        End Sub

        ''' <summary>Logs the failed call and makes subrc nonzero: 99 (call failed) unless the server already set one.</summary>
        Public Shared Function ProcessRFCException(ByVal iEx As Exception, ByRef cSubRc As Integer, ByVal iFm As String) As Integer
            Log.Trace.Exception(iEx, iFm)
            If cSubRc = 0 Then cSubRc = 99
            Return cSubRc
        End Function

        ''' <summary>Row: type, class, number, v1..v4, text. The text is the row's MESSAGE, else class, number and variables.</summary>
        Private Shared Sub Show(ByVal iRows As List(Of String()), ByVal iFm As String)
            Dim lErrors As New List(Of String)
            Dim lWarning As String = Nothing
            For Each r As String() In iRows
                Dim lText As String = r(7)
                If String.IsNullOrEmpty(lText) Then lText = (r(1) & " " & r(2) & " " & String.Join(" ", r, 3, 4)).Trim
                Log.Push(iFm & " " & r(0) & ": " & lText)
                Select Case If(r(0), "").Trim.ToUpperInvariant
                    Case "E", "A", "X" : lErrors.Add(lText)
                    Case "W" : lWarning = lText
                End Select
            Next
            If lErrors.Count > 0 Then
                BExSBMgr.SetStatusBar(BExSBMsg.EnumBEXSBState.ERR, lErrors(0))
                Message.[Error](iFm, String.Join(vbNewLine, lErrors.ToArray))
            ElseIf lWarning IsNot Nothing Then
                BExSBMgr.SetStatusBar(BExSBMsg.EnumBEXSBState.WARN, lWarning)
            End If
        End Sub

    End Class

End Namespace
