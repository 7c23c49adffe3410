Namespace Global.com.sap.bi.et.wad.WADConst

    ''' <summary>Texts of the designer: the default text with &amp;1, &amp;2, ... replaced by the arguments.</summary>
    Public Class WADR3Text
        Public Const cOK As String = "OK"
        Public Const cCANCEL As String = "Cancel"

        ' The id only names the text; the default text is the text.
        Public Shared Function R3Text(ByVal iId As String, ByVal iDefault As String, ByVal ParamArray iArgs() As String) As String
            ' BWTextReport replaces the placeholders from the highest number down; with ten
            ' arguments, "&10" becomes argument ten before "&1" is replaced, so "&1" never eats
            ' the start of "&10".
            Return common.BExTextPool.BWTextReport("", iId, iDefault, iArgs)
        End Function

        Public Shared Function WADText(ByVal iId As String, ByVal iDefault As String, ByVal ParamArray iArgs() As String) As String
            ' The array passes straight through the ParamArray, so the arguments keep their
            ' positions.
            Return R3Text(iId, iDefault, iArgs)
        End Function
    End Class

    Public Class GlobalConst
        ''' <summary>
        ''' Each alias shares a value with a long name (NotModified = 0 up to Failed = 4), so either
        ''' name compares equal.
        ''' </summary>
        Public Enum PromptSaveTemplateResult
            PromptResultNotNecessary
            PromptResultDontSave
            PromptResultCancel
            PromptResultSaveSuccess
            PromptResultSaveError
            NotModified = PromptResultNotNecessary
            NotSaved = PromptResultDontSave
            Cancel = PromptResultCancel
            Saved = PromptResultSaveSuccess
            Failed = PromptResultSaveError
        End Enum

        Public Const AppTitle As String = "Web Template Designer"
        ''' <summary>This designer works on 7.0 templates.</summary>
        Public Const TrueWAD70 As Boolean = True
        ''' <summary>
        ''' The path is built once and ends with a separator, so a file name can be appended
        ''' directly to it.
        ''' </summary>
        Public Shared ReadOnly cTemplateTempFullPath As String = Path.Combine(Path.GetTempPath(), "wadtemplates") & Path.DirectorySeparatorChar

        Public Shared ReadOnly Property IsTWIZOr3x As Boolean
            Get
                ' Because TrueWAD70 is the constant True, the result depends only on APPPrefix; it
                ' is read on each call and compared case-sensitively.
                Return Not TrueWAD70 OrElse common.BExTrace.APPPrefix = "TWIZ"
            End Get
        End Property
    End Class

    ''' <summary>Settings of the program; the host sets them.</summary>
    Public Class PubSettings
        Public Class AppSettings
            ''' <summary>
            ''' These defaults hold until the host assigns values.
            ''' </summary>
            Public Shared HTMLHelpPattern As String = ""
            Public Shared MDHelpPrefix As String = ""
            Public Shared MergeTNTonLoad As Boolean = False
            Public Shared ExpertMode As Boolean = False
        End Class
    End Class

End Namespace
