Namespace Global.com.sap.bi.et.common.BExControls

    Public Interface IBExBCRestriction
        Enum BExBCRestrictionMode
            ''' <summary>Technical names: upper-case letters, digits and underscore.</summary>
            rmName
        End Enum
    End Interface

    Public Class BExControlsConst
        Public Enum EnumRegMode
            emAllUsers
        End Enum
    End Class

    Public Class BExBCRestriction
        ''' <summary>Keeps the characters allowed in technical names (A-Z, 0-9, _); every other character is dropped.</summary>
        Public Shared Function CleanseStr(ByVal iText As String) As String
            Dim lResult As New StringBuilder()
            For Each lChar As Char In iText
                If (lChar >= "A"c AndAlso lChar <= "Z"c) OrElse (lChar >= "0"c AndAlso lChar <= "9"c) OrElse lChar = "_"c Then lResult.Append(lChar)
            Next
            Return lResult.ToString
        End Function
    End Class

End Namespace
