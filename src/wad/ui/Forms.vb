Namespace Global.com.sap.bi.et.wad.ui.Forms

    ''' <summary>The program's base form (WADdlgFakeOpen inherits it).</summary>
    Public Class Form
        Inherits Global.System.Windows.Forms.Form
    End Class

    ''' <summary>
    ''' Label and Button derive from the Windows Forms controls and add no members, so all their
    ''' behavior comes from those base classes.
    ''' </summary>
    Public Class Label
        Inherits Global.System.Windows.Forms.Label
    End Class

    Public Class Button
        Inherits Global.System.Windows.Forms.Button
    End Class

End Namespace
