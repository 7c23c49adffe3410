Imports com.sap.bi.et.common.BExControls

Partial Class WADdlgFakeOpen
    Inherits com.sap.bi.et.wad.ui.Forms.Form

    'Das Formular überschreibt die Dispose-Methode, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Friend WithEvents lblTechname As ui.Forms.Label
    Friend WithEvents lblText As ui.Forms.Label
    Friend WithEvents btnCancel As ui.Forms.Button
    Friend WithEvents btnOK As ui.Forms.Button
    Friend WithEvents txtTechName As com.sap.bi.et.wad.ui.Controls.BExBCTextBox
    Friend WithEvents txtTextLG As com.sap.bi.et.wad.ui.Controls.BExBCTextBox

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(WADdlgFakeOpen))
        Me.txtTechName = New com.sap.bi.et.wad.ui.Controls.BExBCTextBox()
        Me.txtTextLG = New com.sap.bi.et.wad.ui.Controls.BExBCTextBox()
        Me.lblTechname = New com.sap.bi.et.wad.ui.Forms.Label()
        Me.lblText = New com.sap.bi.et.wad.ui.Forms.Label()
        Me.btnCancel = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.btnOK = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.SuspendLayout()
        '
        'txtTechName
        '
        Me.txtTechName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTechName.Location = New System.Drawing.Point(104, 16)
        Me.txtTechName.Name = "txtTechName"
        Me.txtTechName.Size = New System.Drawing.Size(352, 20)
        Me.txtTechName.TabIndex = 0
        Me.txtTechName.Text = "TextBox1"
        '
        'txtTextLG
        '
        Me.txtTextLG.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTextLG.Location = New System.Drawing.Point(104, 56)
        Me.txtTextLG.Name = "txtTextLG"
        Me.txtTextLG.Size = New System.Drawing.Size(352, 20)
        Me.txtTextLG.TabIndex = 1
        Me.txtTextLG.Text = ""
        '
        'lblTechname
        '
        Me.lblTechname.Location = New System.Drawing.Point(8, 16)
        Me.lblTechname.Name = "lblTechname"
        Me.lblTechname.Size = New System.Drawing.Size(88, 16)
        Me.lblTechname.TabIndex = 2
        Me.lblTechname.Text = "Technical Name"
        '
        'lblText
        '
        Me.lblText.Location = New System.Drawing.Point(8, 56)
        Me.lblText.Name = "lblText"
        Me.lblText.Size = New System.Drawing.Size(88, 16)
        Me.lblText.TabIndex = 3
        Me.lblText.Text = "Text"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(376, 88)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 22)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(288, 88)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 22)
        Me.btnOK.TabIndex = 5
        Me.btnOK.Text = "OK"
        '
        'WADdlgFakeOpen
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(464, 117)
        Me.Controls.Add(btnOK)
        Me.Controls.Add(btnCancel)
        Me.Controls.Add(lblText)
        Me.Controls.Add(lblTechname)
        Me.Controls.Add(Me.txtTextLG)
        Me.Controls.Add(Me.txtTechName)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "WADdlgFakeOpen"
        Me.Text = "WADdlgFakeOpen"
        Me.ResumeLayout(False)

    End Sub

End Class
