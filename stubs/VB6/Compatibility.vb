' Stands in for the members of the framework's VB6 compatibility library that the library calls
' (that library is not on Mono).
Namespace Microsoft.VisualBasic.Compatibility.VB6

    ''' <summary>A string of a fixed length: shorter values are padded with blanks, longer ones cut.</summary>
    Public Class FixedLengthString
        Private ReadOnly mLength As Integer
        Private mValue As String

        Public Sub New(ByVal iLength As Integer)
            mLength = iLength
            mValue = New String(" "c, iLength)
        End Sub

        Public Property Value As String
            Get
                Return mValue
            End Get
            Set(ByVal value As String)
                mValue = If(value, "").PadRight(mLength).Substring(0, mLength)
            End Set
        End Property
    End Class

    Public Module Support
        ''' <summary>Joins the arguments with tabs.</summary>
        Public Function TabLayout(ByVal ParamArray iArgs() As Object) As String
            Return String.Join(vbTab, iArgs)
        End Function
    End Module

End Namespace
