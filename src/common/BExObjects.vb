Namespace Global.com.sap.bi.et.common.BExObjects

    ''' <summary>Object types of the open/save and launch services. 0 is no type (Nothing).</summary>
    Public Enum BExObjectType
        query = 1
        view = 2
        ''' <summary>The 7.0 web template.</summary>
        Template = 3
        ''' <summary>The reusable web item.</summary>
        IWebITEM = 4
        weblibitem = IWebITEM
        itemlibrary = 5
        report = 6
        RRI = 7
        RQV = 8
        AnalyzerControl = 9
        AnalyzerQuery = 10
    End Enum

    ''' <summary>Object type codes. QU, HT, IT, IL and VWQV are the server's codes; the others are this program's.</summary>
    Public Class BExObjectConversions
        Private Shared ReadOnly sCodes As String() = {"", "QU", "VWQV", "HT", "IT", "IL", "REP", "RRI", "RQV", "AC", "AQ"}

        Public Shared Function ObjType2ObjTypeString(ByVal iType As BExObjectType) As String
            Return sCodes(CInt(iType))
        End Function

        ''' <summary>An unknown code gives 0 (no type).</summary>
        Public Shared Function ObjTypeString2ObjectType(ByVal iCode As String) As BExObjectType
            Return CType(Math.Max(0, Array.IndexOf(sCodes, If(iCode, "").ToUpperInvariant)), BExObjectType)
        End Function

        ''' <summary>The server's code: BTMP (7.0 template), BITM (reusable item), HT (3.x template), QU (query,
        ''' also for RRI), VWQV (query view, also for RQV); another type keeps its code above.</summary>
        Friend Shared Function ObjType2ServerType(ByVal iType As BExObjectType) As String
            Select Case iType
                Case BExObjectType.Template
                    Return "BTMP"
                Case BExObjectType.IWebITEM
                    Return "BITM"
                Case BExObjectType.report
                    Return "HT"
                Case BExObjectType.query, BExObjectType.RRI
                    Return "QU"
                Case BExObjectType.view, BExObjectType.RQV
                    Return "VWQV"
                Case Else
                    Return ObjType2ObjTypeString(iType)
            End Select
        End Function
    End Class

End Namespace
