Imports com.sap.bi.et.wad.WADBackend

Public Class UIServicesTests

    <Fact>
    Public Sub UniqueNameWithDate_GivesNamesASecondApartWithinOneSecond()
        Dim lFirst = WADBackendUIServices.UniqueNameWithDate("BTMP")
        Dim lSecond = WADBackendUIServices.UniqueNameWithDate("BTMP")
        ' Substring(5) skips the four-letter prefix and its underscore, so only the
        ' yyyyMMdd_HHmmss part is parsed. The second call comes within the same second, yet its
        ' name is one to two seconds later, so names never repeat.
        Assert.Matches("^BTMP_\d{8}_\d{6}$", lFirst)
        Dim lGap = DateTime.ParseExact(lSecond.Substring(5), "yyyyMMdd_HHmmss", Nothing) - DateTime.ParseExact(lFirst.Substring(5), "yyyyMMdd_HHmmss", Nothing)
        Assert.InRange(lGap.TotalSeconds, 1, 2)
        ' A 50-character prefix still gives a 40-character name, so the result is cut to 40
        ' characters.
        Assert.Equal(40, WADBackendUIServices.UniqueNameWithDate(New String("P"c, 50)).Length)
    End Sub

    <Fact>
    Public Sub RGBColor_TextAndValueRoundTrip()
        Assert.Equal("RGB(0,255,0)", WADBackendUIServices.RGBColor2Text(65280))
        Assert.Equal(65280, WADBackendUIServices.RetrieveRGBValue("RGB(0,255,0)"))
    End Sub

    <Fact>
    Public Sub RetrieveRGBValue_WithoutRGBShowsTheSyntaxAndGivesZero()
        ' The single OK click answers the syntax message. Pending being 0 afterwards shows the
        ' message was shown exactly once.
        Using lAnswer As New DialogAnswerer(DialogAnswerer.Click("OK"))
            Assert.Equal(0, WADBackendUIServices.RetrieveRGBValue("0,255,0"))
            Assert.Equal(0, lAnswer.Pending)
        End Using
    End Sub
End Class
