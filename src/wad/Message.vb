Namespace Global.com.sap.bi.et.wad

    ''' <summary>Message boxes of the program, through WinForms.</summary>
    Public Class Message
        ''' <summary>The VB MsgBoxStyle bits for buttons, icon and default button have the same values as the
        ''' WinForms enums, and DialogResult the same as MsgBoxResult: the parts are masked and cast.</summary>
        Public Shared Function MsgBox(ByVal iPrompt As Object, Optional ByVal iStyle As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal iTitle As Object = Nothing) As MsgBoxResult
            Dim lResult As DialogResult = MessageBox.Show(CStr(iPrompt), If(iTitle Is Nothing, "", CStr(iTitle)), _
                CType(iStyle And &H7, MessageBoxButtons), CType(iStyle And &H70, MessageBoxIcon), CType(iStyle And &H300, MessageBoxDefaultButton))
            Return CType(lResult, MsgBoxResult)
        End Function

        Public Shared Sub [Error](ByVal iTitle As String, ByVal iText As String)
            MessageBox.Show(iText, iTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub
    End Class

End Namespace
