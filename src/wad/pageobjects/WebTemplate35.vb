Imports com.sap.bi.et.Communication.RZX2

Namespace Global.com.sap.bi.et.wad.pageobjects

    ''' <summary>A 3.x template: the document text as the server holds it.</summary>
    Public Class WebTemplate35
        Inherits WebTemplate

        Public Property IsItemLib As Boolean

        Private Sub New(ByVal iIsNew As Boolean, ByVal iTechName As String, ByVal iText As String)
            MyBase.New(iIsNew, iTechName, iText)
        End Sub

        Public Shared Function CreateNewTemplate(ByVal iIsNew As Boolean, ByVal iTechName As String, ByVal iText As String) As WebTemplate35
            Return New WebTemplate35(iIsNew, iTechName, iText)
        End Function
    End Class

    Public Interface IChartBlobInfo3x
    End Interface

    Public Class ChartBlobInfo3x
        Public Class WADBackendServicesChart35
            ' Reached only from dead code: a 3.x chart brings no blob rows here.
            Public Shared Sub ChartObjToBLOBTable(ByVal iChart As IChartBlobInfo3x, ByVal iBlobID As String, ByRef etBlobInfo As RSZW_BLOBINFOTable, ByRef etBlobData As RSZW_BLOBDATATable)
            End Sub
        End Class
    End Class

End Namespace
