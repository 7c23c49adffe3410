Namespace Global.com.sap.bi.et.common.BExSB

    ''' <summary>A status bar message.</summary>
    Public Class BExSBMsg
        ''' <summary>Aliases of one role share a value: success, error, warning, busy; I is info.</summary>
        Public Enum EnumBEXSBState
            OK = 0
            B = OK
            ERR = 1
            bexsbsError = ERR
            WARN = 2
            bexsbsWarning = WARN
            BUSY = 3
            H = BUSY
            bexsbsWaiting = BUSY
            I = 4
        End Enum

        Public Enum EnumBEXSBFocusBehaviour
            bexsbfbDefault = 0
            POS0_NONE = 1
        End Enum

        Public ReadOnly SBState As EnumBEXSBState
        Public ReadOnly SBText As String

        Public Sub New(ByVal iState As EnumBEXSBState, ByVal iText As String)
            SBState = iState
            SBText = iText
        End Sub
    End Class

    ''' <summary>A file that could not be read or written.</summary>
    Public Class BExSBMsgFileIOError
        Inherits BExSBMsg
        Public Sub New(ByVal iFileName As String, ByVal iEx As Exception)
            MyBase.New(EnumBEXSBState.ERR, "File '" & iFileName & "' could not be accessed: " & iEx.Message)
        End Sub
    End Class

    ''' <summary>The status bar of the program: keeps the current state and text for the host to show, and a busy count.</summary>
    Public Class BExSBMgr
        Private Shared sState As BExSBMsg.EnumBEXSBState = BExSBMsg.EnumBEXSBState.OK
        Private Shared sText As String = ""
        Private Shared sBusyCount As Integer

        Public Shared ReadOnly Property CurrentState As BExSBMsg.EnumBEXSBState
            Get
                Return sState
            End Get
        End Property

        Public Shared ReadOnly Property CurrentText As String
            Get
                Return sText
            End Get
        End Property

        Public Shared Sub SetStatusBar(ByVal iState As BExSBMsg.EnumBEXSBState, ByVal iText As String)
            sState = iState
            sText = If(iText, "")
        End Sub

        ''' <summary>Posts a message; a final (not busy) one also ends one busy state, as the callers expect
        ''' ("with status output only the status bar message is posted").</summary>
        Public Shared Sub SetStatusBarWAD(ByVal iState As BExSBMsg.EnumBEXSBState, ByVal iText As String, Optional ByVal iFocus As BExSBMsg.EnumBEXSBFocusBehaviour = BExSBMsg.EnumBEXSBFocusBehaviour.bexsbfbDefault)
            If iState <> BExSBMsg.EnumBEXSBState.BUSY AndAlso sBusyCount > 0 Then sBusyCount -= 1
            SetStatusBar(iState, iText)
        End Sub

        Public Shared Sub SetSBMessage(ByVal iMsg As BExSBMsg)
            SetStatusBarWAD(iMsg.SBState, iMsg.SBText)
        End Sub

        ''' <summary>One busy count for all applications (the callers key it by APPPrefix, always the same).</summary>
        Public Shared Sub StartBusy(ByVal iApp As String)
            sBusyCount += 1
        End Sub

        ''' <summary>When the last busy state ends while the bar still shows the busy text, the bar is cleared.</summary>
        Public Shared Sub StopBusy(ByVal iApp As String)
            If sBusyCount > 0 Then sBusyCount -= 1
            If sBusyCount = 0 AndAlso sState = BExSBMsg.EnumBEXSBState.BUSY Then SetStatusBar(BExSBMsg.EnumBEXSBState.OK, "")
        End Sub

        ''' <summary>True starts a busy state showing the text; False only stops it and leaves the text.</summary>
        Public Shared Sub SetBusyStateWAD(ByVal iApp As String, ByVal iBusy As Boolean, Optional ByVal iText As String = "")
            If iBusy Then
                StartBusy(iApp)
                SetStatusBar(BExSBMsg.EnumBEXSBState.BUSY, iText)
            Else
                StopBusy(iApp)
            End If
        End Sub
    End Class

End Namespace
