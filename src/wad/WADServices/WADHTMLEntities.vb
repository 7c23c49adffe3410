Imports com.sap.bi.et.Communication

Namespace Global.com.sap.bi.et.wad.WADServices

    ''' <summary>On a non-Unicode server connection XML travels as Base64 of its UTF-8 bytes, and sources carry
    ''' every character above 127 as &amp;#N;. On a Unicode connection (or none) the strings pass unchanged.</summary>
    Public Class WADHTMLEntities

        Private Shared ReadOnly Property NonUnicode As Boolean
            Get
                Return CommunicationFactory.SAPConnection IsNot Nothing AndAlso Not CommunicationFactory.SAPConnection.isUnicodeABAPStack
            End Get
        End Property

        Public Shared Function EncodeXMLBase64IfRequired(ByVal iText As String) As String
            If Not NonUnicode OrElse String.IsNullOrEmpty(iText) Then Return iText
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(iText))
        End Function

        Public Shared Function decodeXMLBase64IfRequired(ByVal iText As String) As String
            If Not NonUnicode OrElse String.IsNullOrEmpty(iText) Then Return iText
            Return Encoding.UTF8.GetString(Convert.FromBase64String(iText))
        End Function

        ''' <summary>Each code point above 127 (a surrogate pair is one) becomes &amp;#N;.</summary>
        Public Shared Function StringUCEntityEncodeIfNecessary(ByVal iText As String) As String
            If Not NonUnicode OrElse String.IsNullOrEmpty(iText) Then Return iText
            Dim lResult As New StringBuilder(iText.Length)
            Dim lPos As Integer = 0
            While lPos < iText.Length
                If AscW(iText(lPos)) <= 127 Then
                    lResult.Append(iText(lPos))
                ElseIf Char.IsSurrogatePair(iText, lPos) Then
                    lResult.Append("&#" & Char.ConvertToUtf32(iText, lPos).ToString & ";")
                    lPos += 1
                Else
                    lResult.Append("&#" & AscW(iText(lPos)).ToString & ";")
                End If
                lPos += 1
            End While
            Return lResult.ToString
        End Function

        ''' <summary>The reverse: only references above 127 are turned back, so &amp;#60; and the like stay.</summary>
        Public Shared Function StringUCEntityDecodeIfNecessary(ByVal iText As String) As String
            If Not NonUnicode OrElse String.IsNullOrEmpty(iText) Then Return iText
            Return Global.System.Text.RegularExpressions.Regex.Replace(iText, "&#(\d{3,7});", AddressOf DecodeRef)
        End Function

        Private Shared Function DecodeRef(ByVal iMatch As Global.System.Text.RegularExpressions.Match) As String
            Dim lCode As Integer = CInt(iMatch.Groups(1).Value)
            If lCode <= 127 OrElse lCode > &H10FFFF Then Return iMatch.Value
            Return If(lCode < &H10000, CStr(ChrW(lCode)), Char.ConvertFromUtf32(lCode))
        End Function

    End Class

End Namespace
