' Stands in for the BI server's RRXWS parameter table type (web item parameters for value help).
Namespace com.sap.bi.et.Communication

    Public Class rrxws
        Public Class RSWEBPUB_S_PARAMETER
            Public PARAMETER, VALUE As String
        End Class

        Public Class RSWEBPUB_T_PARAMETER
            Inherits RfcTable(Of RSWEBPUB_S_PARAMETER)

            ''' <summary>A new row, not yet added.</summary>
            Public Function CreateNewRow() As RSWEBPUB_S_PARAMETER
                Return New RSWEBPUB_S_PARAMETER
            End Function
        End Class
    End Class

End Namespace
