Namespace Global.com.sap.bi.et.common

    ''' <summary>Application trace: lines go to System.Diagnostics.Trace, prefixed by the application.</summary>
    Public Class BExTrace
        ''' <summary>Application prefix; "TWIZ" marks the wizard host, this designer is "WAD".</summary>
        Public Shared APPPrefix As String = "WAD"
        Public Shared ReadOnly TrcApp As New Global.System.Diagnostics.TraceSwitch("WAD", "WAD application trace")

        Public Shared Sub TraceLog(ByVal iText As String)
            Global.System.Diagnostics.Trace.WriteLine(iText, APPPrefix)
        End Sub

        Public Shared Sub WriteLineADMIN(ByVal iText As String, ByVal iValue As String, Optional ByVal iDetail As String = "")
            Global.System.Diagnostics.Trace.WriteLine(iText & " " & iValue & If(String.IsNullOrEmpty(iDetail), "", " " & iDetail), APPPrefix & " ADMIN")
        End Sub
    End Class

End Namespace
