Imports com.sap.bi.et.Communication

Namespace Global.com.sap.bi.et.wad.info

    ''' <summary>Support package level of the connected server.</summary>
    Public Class Backend
        ' A 7.0 server (ServerVersion >= "40A00", as the callers test) whose last two digits, the support package, are at least the given one.
        Private Shared Function AtLeast(ByVal iSP As String) As Boolean
            If Not CommunicationFactory.Connected Then Return False
            Dim lVersion As String = CommunicationFactory.SAPConnection.ServerVersion
            Return lVersion >= "40A00" AndAlso lVersion.Substring(lVersion.Length - 2) >= iSP
        End Function

        Public Shared ReadOnly Property isMinimumSP12 As Boolean
            Get
                Return AtLeast("12")
            End Get
        End Property

        Public Shared ReadOnly Property isMinimumSP15 As Boolean
            Get
                Return AtLeast("15")
            End Get
        End Property
    End Class

End Namespace
