' Shows a small modal dialog that asks for an object's technical name and long text for a given
' object type and hands both back to the caller. Run prefills the two text boxes through
' RegGetValue with keys built from the object type, then lets non-empty caller values override
' them, shows the form through WADDialogStarter and copies the edited values into the ByRef
' arguments only when the user confirms with OK.
Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.common.BExControls
Imports com.sap.bi.et.wad.wadconst

Public Class WADdlgFakeOpen
    Inherits com.sap.bi.et.wad.ui.Forms.Form

    Private mOSType As BExObjectType

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Property TechName() As String
        Get
            Return Me.txtTechName.Text
        End Get
        Set(ByVal Value As String)
            ' Empty values are ignored so a prefilled name is not blanked; TextLG follows the same
            ' rule.
            If Not Value = String.Empty Then
                Me.txtTechName.Text = Value
            End If
        End Set
    End Property

    Public Property OSType() As BExObjectType
        Get
            Return Me.mOSType
        End Get
        Set(ByVal Value As BExObjectType)
            Me.mOSType = Value
        End Set
    End Property

    Public Property TextLG() As String
        Get
            Return Me.txtTextLG.Text
        End Get
        Set(ByVal Value As String)
            If Not Value = String.Empty Then
                Me.txtTextLG.Text = Value
            End If
        End Set
    End Property

    Private Sub WADdlgFakeOpen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.btnOK.Text = WADR3Text.cOK
        Me.btnCancel.Text = WADR3Text.cCANCEL
        ' Only the technical name box gets the rmName restriction mode; the long text box keeps
        ' its default.
        Me.txtTechName.RestrictionMode = IBExBCRestriction.BExBCRestrictionMode.rmName
    End Sub

    Public Shared Function Run(ByVal iType As BExObjectType, _
                               ByRef cTechName As String, _
                               ByRef cText As String, _
                               ByVal iParentForm As System.Windows.Forms.Form _
                              ) As Boolean

        Using mForm As New WADdlgFakeOpen()

            mForm.OSType = iType
            mForm.txtTechName.RegGetValue("WAD", "OPEN_TECHNAME_" & mForm.mOSType, BExControlsConst.EnumRegMode.emAllUsers)
            mForm.txtTextLG.RegGetValue("WAD", "OPEN_TECHNAME_TEXT_" & mForm.mOSType, BExControlsConst.EnumRegMode.emAllUsers)
            mForm.Text = iType.ToString
            ' "%NV%" is treated like an empty name, so the prefilled value stays in the box.
            If Not cTechName = String.Empty AndAlso Not cTechName = "%NV%" Then
                mForm.TechName = cTechName
            End If
            If Not cText = String.Empty Then
                mForm.TextLG = cText
            End If
            ' On Cancel or any other result cTechName and cText keep what the caller passed in;
            ' the Using block disposes the form on both paths.
            If WADDialogStarter.ShowDialog(mForm, iParentForm, Nothing, Nothing) = Windows.Forms.DialogResult.OK Then
                cText = mForm.TextLG
                cTechName = mForm.TechName
                Return True
            Else
                Return False
            End If
        End Using
    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Setting DialogResult before hiding ends the modal display with OK, which Run checks
        ' before reading the text boxes.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Hide()
    End Sub

End Class
