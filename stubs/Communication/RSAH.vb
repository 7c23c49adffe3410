' Stands in for the BI server's function group RSAH (bringing the server's GUI to the front).
Namespace com.sap.bi.et.Communication

    Public Class RSAH
        ''' <summary>There is no server GUI here: the call does nothing.</summary>
        Public Sub RSAH_ENSURE_GUI_VISIBLE(ByVal iVisible As String)
        End Sub
    End Class

End Namespace
