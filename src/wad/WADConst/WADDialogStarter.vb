Namespace Global.com.sap.bi.et.wad.WADConst

    Public Class WADDialogStarter

        ''' <summary>
        ''' Shows iForm modally over iParent (or with no owner when iParent is Nothing). The two
        ''' last arguments are Nothing at every call and have no effect.
        ''' </summary>
        Public Shared Function ShowDialog(ByVal iForm As Form, ByVal iParent As Form, ByVal iArg1 As Object, ByVal iArg2 As Object) As DialogResult
            If iParent Is Nothing Then Return iForm.ShowDialog()
            iForm.StartPosition = FormStartPosition.CenterParent
            Return iForm.ShowDialog(iParent)
        End Function

    End Class

End Namespace
