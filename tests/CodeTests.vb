' The rules of OHCompare's Code.vb that its jobs rest on.
Public Class CodeTests

    <Fact>
    Public Sub HexToCharReadsPairsAndRefusesAnOddLength()
        ' Each pair of hex digits becomes one character: "41" gives A and "42" gives B; a leftover
        ' single digit must raise.
        Assert.Equal("AB", OHCompare.Code1.HexToChar("4142"))
        Assert.Equal("", OHCompare.Code1.HexToChar(""))
        Assert.ThrowsAny(Of Exception)(Function() OHCompare.Code1.HexToChar("414"))
    End Sub

    <Fact>
    Public Sub TrimWhiteSpaceCutsSpacesLineBreaksAndTabsAtBothEnds()
        Assert.Equal("a b", OHCompare.Code1.TrimWhiteSpace(" " & vbCrLf & "a b" & vbTab & " "))
        Assert.Equal("", OHCompare.Code1.TrimWhiteSpace(vbTab & " " & vbCrLf))
        Assert.Equal("", OHCompare.Code1.TrimWhiteSpace(""))
    End Sub

    <Fact>
    Public Sub QuoteApostropheDoublesEachApostropheOnce()
        Assert.Equal("it''s", OHCompare.Code1.QuoteApostrophe("it's"))
        Assert.Equal("''''", OHCompare.Code1.QuoteApostrophe("''"))
        Assert.Equal("none", OHCompare.Code1.QuoteApostrophe("none"))
    End Sub

    <Fact>
    Public Sub DecryptShiftsByTheCycleTheFirstCharacterPicks()
        Dim kp() As Integer = {4, -5, 11}
        Dim plain As String = "Secret9"
        ' "8" picks offset 1 to start: the offsets then run 1, 2, 0, 1, ...
        Dim coded As String = "8"
        For i As Integer = 0 To plain.Length - 1
            ' Worked: for i = 0 the offset is (1 + 0) Mod 3 = 1, so "S" (83) plus kp(1) = -5
            ' becomes 78.
            coded &= ChrW(AscW(plain(i)) + kp((1 + i) Mod 3))
        Next
        Assert.Equal(plain, OHCompare.Code1.Decrypt(coded))
        ' A string starting with "4", and an empty one, are both expected to decrypt to "".
        Assert.Equal("", OHCompare.Code1.Decrypt("4abc"))
        Assert.Equal("", OHCompare.Code1.Decrypt(""))
    End Sub

End Class
