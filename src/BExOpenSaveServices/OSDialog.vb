Imports com.sap.bi.et.common.BExControls

Namespace Global.com.sap.bi.et.BExOpenSaveServices

    ''' <summary>
    ''' The provider's one dialog: the server's objects (lvwObjects), a technical name (txtTechName),
    ''' a text (txtText), a folder or role (txtFolder), btnOK and btnCancel.
    ''' </summary>
    Friend Class OSDialog
        Inherits Form

        ''' <summary>
        ''' Open accepts only a name that is in the list. Save takes any typed name and text, and
        ''' asks before reusing a listed name. Folder hides the list and leaves only the role box
        ''' editable.
        ''' </summary>
        Friend Enum DialogMode
            Open
            Save
            Folder
        End Enum

        ''' <summary>
        ''' Each item's Tag holds the OSObjectInfo it was built from. FindNode and the selection
        ''' handler cast it back, so every added item must carry one.
        ''' </summary>
        Friend WithEvents lvwObjects As New ListView
        Friend txtTechName As New com.sap.bi.et.wad.ui.Controls.BExBCTextBox
        Friend txtText As New TextBox
        Friend txtFolder As New TextBox
        Friend WithEvents btnOK As New Button
        Friend btnCancel As New Button
        Private ReadOnly mMode As DialogMode
        ''' <summary>The object chosen on OK; for Open the listed node itself.</summary>
        Friend Selected As OSObjectInfo
        ''' <summary>
        ''' Set only in Save mode, when the typed name matches a listed object and the user answered
        ''' Yes. SaveObjectAsNew hands it on as ObjectSelectedForOverwrite.
        ''' </summary>
        Friend Overwrite As Boolean

        ''' <summary>
        ''' Every control is built in code. Rows and buttons are anchored to the bottom, so in
        ''' Folder mode, when the form loses 246 pixels (the list's top 8 plus its height 238), each
        ''' of them moves up by 246. For example, the technical-name row goes from 254 to 8 and the
        ''' buttons from 338 to 92.
        ''' </summary>
        Friend Sub New(ByVal iMode As DialogMode, ByVal iTitle As String, ByVal iNodes As List(Of OSObjectInfo), _
                       ByVal iTechName As String, ByVal iText As String)
            mMode = iMode
            Name = "OSDialog"
            Text = iTitle
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            ClientSize = New Drawing.Size(520, 368)

            lvwObjects.Name = "lvwObjects"
            lvwObjects.View = View.Details
            lvwObjects.FullRowSelect = True
            lvwObjects.MultiSelect = False
            lvwObjects.HideSelection = False
            lvwObjects.SetBounds(8, 8, 504, 238)
            lvwObjects.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            lvwObjects.Columns.Add("Technical Name", 160)
            lvwObjects.Columns.Add("Text", 260)
            lvwObjects.Columns.Add("Type", 70)
            ' Folder mode passes Nothing here, which leaves the list empty.
            If iNodes IsNot Nothing Then
                For Each lNode As OSObjectInfo In iNodes
                    ' The third column shows the enum name, for example "Template".
                    Dim lItem As New ListViewItem(New String() {lNode.ObjTechName, lNode.ObjText, lNode.ObjType.ToString})
                    lItem.Tag = lNode
                    lvwObjects.Items.Add(lItem)
                Next
            End If
            Controls.Add(lvwObjects)

            ' A new name must be a technical name; names to open come from the list as they are.
            If iMode = DialogMode.Save Then txtTechName.RestrictionMode = IBExBCRestriction.BExBCRestrictionMode.rmName
            AddRow("Technical Name", "lblTechName", txtTechName, "txtTechName", 254)
            AddRow("Text", "lblText", txtText, "txtText", 282)
            ' AddRow returns the label so that it can be hidden together with its box.
            Dim lFolderLabel As Label = AddRow("Role", "lblFolder", txtFolder, "txtFolder", 310)
            txtTechName.Text = iTechName
            txtText.Text = iText
            ' In Open mode only the name can be typed. In Save mode name, text and role are all
            ' editable. In Folder mode name and text are read-only and only the role can be typed.
            txtTechName.ReadOnly = (iMode = DialogMode.Folder)
            txtText.ReadOnly = (iMode <> DialogMode.Save)
            lFolderLabel.Visible = (iMode <> DialogMode.Open)
            txtFolder.Visible = (iMode <> DialogMode.Open)

            btnOK.Name = "btnOK"
            btnOK.Text = "OK"
            btnOK.SetBounds(352, 338, 76, 24)
            btnCancel.Name = "btnCancel"
            btnCancel.Text = "Cancel"
            btnCancel.SetBounds(436, 338, 76, 24)
            ' Only Cancel closes the form by itself. OK has no DialogResult, so btnOK_Click can
            ' refuse by returning and the dialog stays open.
            btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
            For Each lButton As Button In New Button() {btnOK, btnCancel}
                lButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
                Controls.Add(lButton)
            Next
            ' Enter runs btnOK_Click, so it passes through the same checks as a click.
            AcceptButton = btnOK
            CancelButton = btnCancel
            ' A folder reference needs no list: the form shrinks by the list's height.
            If iMode = DialogMode.Folder Then
                lvwObjects.Visible = False
                ClientSize = New Drawing.Size(520, 368 - 246)
            End If
        End Sub

        ''' <summary>
        ''' The label sits 3 pixels below its box to line up the text. A row at 254 puts the box at
        ''' 254 and the label at 257, and the box spans 112 to 512, matching the list's right edge
        ''' (8 + 504).
        ''' </summary>
        Private Function AddRow(ByVal iLabel As String, ByVal iLabelName As String, ByVal iBox As TextBox, ByVal iBoxName As String, ByVal iTop As Integer) As Label
            Dim lLabel As New Label
            lLabel.Name = iLabelName
            lLabel.Text = iLabel
            lLabel.SetBounds(8, iTop + 3, 100, 20)
            lLabel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            iBox.Name = iBoxName
            iBox.SetBounds(112, iTop, 400, 20)
            iBox.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            Controls.Add(lLabel)
            Controls.Add(iBox)
            Return lLabel
        End Function

        ''' <summary>The listed object of that name: the selected one if it has it, else the first.</summary>
        Private Function FindNode(ByVal iName As String) As OSObjectInfo
            ' The selected item is tried first because ListNodes can list the same technical name
            ' under several types. The one the user clicked then wins over the first match.
            ' Matching ignores case, so "abc" finds "ABC".
            For Each lItem As ListViewItem In lvwObjects.SelectedItems
                If String.Equals(lItem.Text, iName, StringComparison.OrdinalIgnoreCase) Then Return CType(lItem.Tag, OSObjectInfo)
            Next
            For Each lItem As ListViewItem In lvwObjects.Items
                If String.Equals(lItem.Text, iName, StringComparison.OrdinalIgnoreCase) Then Return CType(lItem.Tag, OSObjectInfo)
            Next
            Return Nothing
        End Function

        Private Sub lvwObjects_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvwObjects.SelectedIndexChanged
            ' Moving the selection fires this event once with nothing selected. Returning here
            ' keeps the boxes as they were.
            If lvwObjects.SelectedItems.Count = 0 Then Return
            Dim lNode As OSObjectInfo = CType(lvwObjects.SelectedItems(0).Tag, OSObjectInfo)
            txtTechName.Text = lNode.ObjTechName
            txtText.Text = lNode.ObjText
        End Sub

        Private Sub lvwObjects_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lvwObjects.DoubleClick
            ' A double-click takes the same path as OK, including the existence and overwrite
            ' checks.
            btnOK.PerformClick()
        End Sub

        ''' <summary>Open takes only a listed object; Save asks before overwriting a listed one.</summary>
        Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
            Dim lName As String = txtTechName.Text.Trim()
            ' An empty or blank name does nothing and the dialog stays open.
            If lName = "" Then Return
            Dim lNode As OSObjectInfo = FindNode(lName)
            If mMode = DialogMode.Open Then
                If lNode Is Nothing Then
                    MessageBox.Show(Me, "Object " & lName & " does not exist.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If
                ' Open hands back the server's node itself, so its ObjKey, AttributeKey and
                ' ObjType are kept.
                Selected = lNode
            Else
                If mMode = DialogMode.Save AndAlso lNode IsNot Nothing Then
                    If MessageBox.Show(Me, "Object " & lName & " already exists. Overwrite it?", Text, _
                                       MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.Yes Then Return
                    Overwrite = True
                End If
                ' Save and Folder build a new info whose key is the typed name and whose ObjType
                ' is the default. SaveObjectAsNew sets the type afterwards, and
                ' CreateObjectRefInFolder reads txtFolder instead of this.
                Selected = New OSObjectInfo
                Selected.ObjTechName = lName
                Selected.ObjKey = lName
                Selected.ObjText = txtText.Text
            End If
            ' Setting DialogResult closes the modal form and makes ShowDialog return OK.
            DialogResult = System.Windows.Forms.DialogResult.OK
        End Sub

    End Class

End Namespace
