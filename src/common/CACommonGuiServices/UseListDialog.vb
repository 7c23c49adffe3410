Imports com.sap.bi.et.Communication

Namespace Global.com.sap.bi.et.common.CACommonGuiServices

    ''' <summary>
    ''' Modal list of the objects that use one object (a RZX2.RSZW_USELISTTable): label lblObject,
    ''' list lvwUseList (type, technical name, text of each user), button btnClose.
    ''' </summary>
    Public Class UseListDialog

        ''' <summary>
        ''' These three fields hold what SetObjectInfo stores until Run builds the label; if Run
        ''' comes first, VB concatenation treats Nothing as an empty string, so the label shows only
        ''' the two spaces.
        ''' </summary>
        Private mType As String
        Private mText As String
        Private mName As String
        ''' <summary>The use list, a RZX2.RSZW_USELISTTable; Nothing shows an empty list.</summary>
        Public UseList As Object

        Public Sub SetObjectInfo(ByVal iType As String, ByVal iText As String, ByVal iName As String)
            mType = iType
            mText = iText
            mName = iName
        End Sub

        Public Sub Run()
            ' Each Run builds a new form with three new controls, and the Using block disposes
            ' them after the dialog closes, so the dialog can be run again.
            Using lForm As New Form, lList As New ListView, lLabel As New Label, lClose As New Button
                lForm.Name = "UseListDialog"
                lForm.Text = "Where-Used List"
                lForm.ClientSize = New Drawing.Size(480, 300)
                lForm.StartPosition = FormStartPosition.CenterParent
                lForm.ShowInTaskbar = False
                lLabel.Name = "lblObject"
                ' With type "QUERY", name "ZQ1" and text "Sales", the label reads "QUERY ZQ1
                ' Sales".
                lLabel.Text = mType & " " & mName & " " & mText
                lLabel.SetBounds(8, 8, 464, 20)
                lList.Name = "lvwUseList"
                lList.View = View.Details
                lList.FullRowSelect = True
                lList.SetBounds(8, 32, 464, 228)
                ' The four anchors make the list grow and shrink with the form, while the button
                ' stays at the bottom right.
                lList.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                ' The column widths add up to 450 (70 + 160 + 220), which fits inside the list's
                ' width of 464.
                lList.Columns.Add("Type", 70)
                lList.Columns.Add("Technical Name", 160)
                lList.Columns.Add("Text", 220)
                ' TryCast gives Nothing both for Nothing and for an object of another type, so the
                ' list stays empty and no error is raised.
                Dim lTable As RZX2.RSZW_USELISTTable = TryCast(UseList, RZX2.RSZW_USELISTTable)
                If lTable IsNot Nothing Then
                    For Each lRow As RZX2.RSZW_USELIST In lTable
                        ' Each row becomes one item whose three cells follow the column order:
                        ' type, technical name, text.
                        lList.Items.Add(New ListViewItem(New String() {lRow.REFOBJTYPE, lRow.REFOBJID, lRow.REFOBJTEXT}))
                    Next
                End If
                lClose.Name = "btnClose"
                lClose.Text = "Close"
                lClose.SetBounds(396, 268, 76, 24)
                lClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
                ' The button closes the dialog, and because it is both the accept and the cancel
                ' button, Enter and Esc close it too; the result of ShowDialog is not used.
                lClose.DialogResult = DialogResult.OK
                lForm.Controls.AddRange(New Control() {lLabel, lList, lClose})
                lForm.AcceptButton = lClose
                lForm.CancelButton = lClose
                lForm.ShowDialog()
            End Using
        End Sub

    End Class

End Namespace
