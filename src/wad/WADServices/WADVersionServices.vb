Imports com.sap.bi.et.common.BExXMLServices

Namespace Global.com.sap.bi.et.wad.WADServices

    Public Class WADVersionServices
        ''' <summary>The newest document version this designer reads and writes.</summary>
        Public Const CurrentVersion As Integer = 1

        ''' <summary>Versions up to CurrentVersion are read as they are (no update step
        ''' exists yet), so the document stays unchanged and True is returned; a document of a newer designer
        ''' can't be updated: False, and the callers load the original source.</summary>
        Public Shared Function PerformUpdateTransformationIfNecessary(ByRef cDoc As BExXMLDoc, ByVal iVersion As Integer) As Boolean
            Return iVersion <= CurrentVersion
        End Function
    End Class

End Namespace
