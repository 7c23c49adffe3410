Imports com.sap.bi.et.common

Namespace Global.com.sap.bi.et.wad.conv

    ''' <summary>File formats a template is exported to; the formats' order is the file dialog's filter order.</summary>
    Public Class WADOutputFormat
        Public Enum EnumFormats
            ''' <summary>The indented template XML.</summary>
            HTML
        End Enum

        Public Shared ReadOnly Property FilterStrings As String
            Get
                Return "Web Template (*.htm;*.html)|*.htm;*.html"
            End Get
        End Property

        ''' <summary>Zero-based filter position of the format.</summary>
        Public Shared Function FilterIndex(ByVal iFormat As EnumFormats) As Integer
            Return CInt(iFormat)
        End Function

        Public Shared Function FilterIndex2OutputFormat(ByVal iIndex As Integer) As EnumFormats
            Return CType(iIndex, EnumFormats)
        End Function

        Public Shared Function FileExtension(ByVal iFormat As EnumFormats) As String
            Return "htm"
        End Function

        ''' <summary>Writes the (indented template XML) text to the file; file errors reach the caller.</summary>
        Public Shared Function ConvertToFile(ByVal iFormat As EnumFormats, ByVal iText As String, ByVal iFullFileName As String) As Boolean
            BExFileServices.StringToFileFN(iFullFileName, iText)
            Return True
        End Function
    End Class

End Namespace
