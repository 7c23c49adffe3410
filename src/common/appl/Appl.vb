Namespace Global.com.sap.bi.et.common.appl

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
            Private ReadOnly mName As String
            Friend Sub New(ByVal iName As String)
                mName = iName
            End Sub

            Public Sub Fail(ByVal iText As String, Optional ByVal iDetail As String = "")
                Write("FAIL " & iText & If(String.IsNullOrEmpty(iDetail), "", " " & iDetail))
            End Sub

            Public Sub Assert(ByVal iCondition As Boolean, ByVal iText As String, Optional ByVal iDetail As String = "")
                If Not iCondition Then Fail(iText, iDetail)
            End Sub

            Public Sub Exception(ByVal iEx As Global.System.Exception, Optional ByVal iText As String = "")
                Write("EXCEPTION " & iText & " " & If(iEx Is Nothing, "", iEx.ToString))
            End Sub

            Public Sub Exception(ByVal iText As String, ByVal iEx As Global.System.Exception)
                Exception(iEx, iText)
            End Sub

            Private Sub Write(ByVal iLine As String)
                Global.System.Diagnostics.Trace.WriteLine(iLine, mName)
            End Sub
        End Class

        Public Shared ReadOnly Trace As New Channel("Trace")
        Public Shared ReadOnly Debug As New Channel("Debug")

        Public Shared Sub Push(ByVal iText As String)
            Global.System.Diagnostics.Trace.WriteLine(iText, "Log")
        End Sub

        Public Shared Sub Push(ByVal iLevel As Level, ByVal iText As String)
            Global.System.Diagnostics.Trace.WriteLine(iText, "Log " & iLevel.ToString)
        End Sub
    End Class

    ''' <summary>What the program is doing, for the host to show: a stack of server calls, busy actions and dialogs;
    ''' Free ends the newest one.</summary>
    Public Class State
        Private Shared ReadOnly sActions As New List(Of String)

        Public Shared Sub ServerCall(ByVal iName As String, Optional ByVal iOwner As Object = Nothing)
            sActions.Add(iName)
        End Sub

        Public Shared Sub Busy(ByVal iCall As [Call], ByVal iText As String)
            sActions.Add(iText)
        End Sub

        Public Shared Sub DialogStart(ByVal iCall As [Call])
            sActions.Add(iCall.ToString)
        End Sub

        Public Shared Sub Free()
            If sActions.Count > 0 Then sActions.RemoveAt(sActions.Count - 1)
        End Sub

        ''' <summary>The newest running action, "" when idle.</summary>
        Public Shared ReadOnly Property Current As String
            Get
                Return If(sActions.Count = 0, "", sActions(sActions.Count - 1))
            End Get
        End Property

        Public Shared ReadOnly Property Depth As Integer
            Get
                Return sActions.Count
            End Get
        End Property
    End Class

End Namespace
