Namespace Global.com.sap.bi.et.common.appl

    ''' <summary>
    ''' The brackets are needed because Call is a VB keyword; State.Busy and State.DialogStart
    ''' accept these values but do nothing with them.
    ''' </summary>
    Public Enum [Call]
        CallInAppl
        DeleteObj
    End Enum

    ''' <summary>Program log: every entry is a line on System.Diagnostics.Trace (asserts never stop the program).</summary>
    Public Class Log
        Public Enum Level
            ERR
        End Enum

        ''' <summary>One log channel (Trace or Debug).</summary>
        Public Class Channel
            ''' <summary>
            ''' This name is the category of every line the channel writes, so lines from the two
            ''' shared channels differ only by "Trace" or "Debug".
            ''' </summary>
            Private ReadOnly mName As String
            Friend Sub New(ByVal iName As String)
                mName = iName
            End Sub

            ''' <summary>
            ''' The detail is added after a space only when it is not empty, so Fail("x") writes
            ''' "FAIL x".
            ''' </summary>
            Public Sub Fail(ByVal iText As String, Optional ByVal iDetail As String = "")
                Write("FAIL " & iText & If(String.IsNullOrEmpty(iDetail), "", " " & iDetail))
            End Sub

            ''' <summary>
            ''' A false condition only writes a FAIL line and never throws.
            ''' </summary>
            Public Sub Assert(ByVal iCondition As Boolean, ByVal iText As String, Optional ByVal iDetail As String = "")
                If Not iCondition Then Fail(iText, iDetail)
            End Sub

            Public Sub Exception(ByVal iEx As Global.System.Exception, Optional ByVal iText As String = "")
                ' A Nothing exception still writes a line, ending with a space; otherwise ToString
                ' adds the exception's type, message and stack trace.
                Write("EXCEPTION " & iText & " " & If(iEx Is Nothing, "", iEx.ToString))
            End Sub

            ''' <summary>
            ''' This overload takes the same arguments in the other order and forwards them.
            ''' </summary>
            Public Sub Exception(ByVal iText As String, ByVal iEx As Global.System.Exception)
                Exception(iEx, iText)
            End Sub

            Private Sub Write(ByVal iLine As String)
                Global.System.Diagnostics.Trace.WriteLine(iLine, mName)
            End Sub
        End Class

        ''' <summary>
        ''' Both channels write through Trace.WriteLine, so Debug lines are not dropped in builds
        ''' without DEBUG.
        ''' </summary>
        Public Shared ReadOnly Trace As New Channel("Trace")
        Public Shared ReadOnly Debug As New Channel("Debug")

        Public Shared Sub Push(ByVal iText As String)
            Global.System.Diagnostics.Trace.WriteLine(iText, "Log")
        End Sub

        Public Shared Sub Push(ByVal iLevel As Level, ByVal iText As String)
            ' Level has a single member, so the category here is always "Log ERR".
            Global.System.Diagnostics.Trace.WriteLine(iText, "Log " & iLevel.ToString)
        End Sub
    End Class

    ''' <summary>Marks where the program starts a server call, a busy action or a dialog;
    ''' Free marks where it ends. Nothing is kept.</summary>
    Public Class State
        Public Shared Sub ServerCall(ByVal iName As String, Optional ByVal iOwner As Object = Nothing)
        End Sub

        Public Shared Sub Busy(ByVal iCall As [Call], ByVal iText As String)
        End Sub

        Public Shared Sub DialogStart(ByVal iCall As [Call])
        End Sub

        Public Shared Sub Free()
        End Sub
    End Class

End Namespace
