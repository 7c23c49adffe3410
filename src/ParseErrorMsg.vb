Option Strict On
Option Explicit On 
Imports com.sap.bi.et.wad.wadconst
Public Class ParseErrorMsg
    ' Describes Datatype to return error messages during parsing of a webtemplate

    ' Begin Point 842931 2005: Error & Warning message >2 lines
    Public ErrorText As String
    ' End Point 842931 2005: Error & Warning message >2 lines
    Public ErrorDetails As String
    Public ErrorType As EnumHTMLEditErrType
    ''' <summary>
    ''' Short limits positions to 32767.
    ''' </summary>
    Public PosStart As Short
    Public PosEnd As Short
    Public BWTag As Object

    ''' <summary>
    ''' Positions are set to -1 so a message that never got a location can be told apart from
    ''' one at position 0.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        ' universal initialization
        ErrorText = WADR3Text.R3Text("ID_WP_ERR_UNCLASSIFIED_ERROR", "Unclassified Error")
        ErrorType = EnumHTMLEditErrType.eUndefined
        PosStart = -1
        PosEnd = -1
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Public Enum EnumHTMLEditErrType
        eWarning
        eBWObjTag
        ePureHTML
        eUndefined ' default
    End Enum

End Class
