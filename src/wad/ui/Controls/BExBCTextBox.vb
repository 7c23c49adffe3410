Imports com.sap.bi.et.common.BExControls

Namespace Global.com.sap.bi.et.wad.ui.Controls

    ''' <summary>A text box that can keep its text a technical name and be filled from the registry.</summary>
    Public Class BExBCTextBox
        Inherits TextBox

        Private mRestricted As Boolean
        Private mMode As IBExBCRestriction.BExBCRestrictionMode

        ''' <summary>rmName: on every change the text is upper-cased and cleansed by BExBCRestriction.CleanseStr.</summary>
        Public Property RestrictionMode() As IBExBCRestriction.BExBCRestrictionMode
            Get
                Return mMode
            End Get
            Set(ByVal value As IBExBCRestriction.BExBCRestrictionMode)
                mMode = value
                mRestricted = True
                Cleanse()
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            If mRestricted Then Cleanse()
            MyBase.OnTextChanged(e)
        End Sub

        Private Sub Cleanse()
            Dim lClean As String = BExBCRestriction.CleanseStr(Text.ToUpperInvariant())
            If lClean = Text Then Return
            Dim lPos As Integer = SelectionStart
            Text = lClean
            SelectionStart = Math.Min(lPos, lClean.Length)
        End Sub

        ''' <summary>
        ''' Fills the box with the value under HKEY_CURRENT_USER\Software\iApp named iKey ("" when there
        ''' is none), the path BExRegistryServices reads; iMode names no other place here.
        ''' </summary>
        Public Sub RegGetValue(ByVal iApp As String, ByVal iKey As String, ByVal iMode As BExControlsConst.EnumRegMode)
            Text = CStr(If(com.sap.bi.et.common.BExRegistryServices.GetValue(iApp, iKey), ""))
        End Sub

    End Class

End Namespace
