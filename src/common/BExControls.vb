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
            For Each c As Char In iText
                If (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "_"c Then lResult.Append(c)
            Next
            Return lResult.ToString
        End Function
    End Class

End Namespace
