''' <summary>
''' Runs clsWinSCard.getCardID against a reader set up by Card.PutOnReader, where the first line is
''' the card's ATR and later lines are its data. A MIFARE Classic 1K ATR must give its name, the
''' MIFARE flag and the UID from the next line. An ATR without the storage-card prefix still
''' succeeds, with both flags False. An empty reader must fail after roughly its 500 ms timeout with
''' the timeout message. A removed reader, or a FeliCa card with a single data line, fails with the
''' code of the step that failed.
''' </summary>
Public Class clsWinSCardTests

    Private Const FELICA_ATR As String = "3B 8F 80 01 80 4F 0C A0 00 00 03 06 11 00 3B 00 00 00 00 42"

    <Fact>
    Public Sub ReadsUidOfMifareClassic1K()
        Card.PutOnReader("3B 8F 80 01 80 4F 0C A0 00 00 03 06 03 00 01 00 00 00 00 6A", "04 A2 24 3C")
        Dim cls As New clsWinSCard With {.Timeout_MilliSecond = 3000}
        Assert.True(cls.getCardID(), cls.ErrorMsg)
        Assert.True(cls.IsMifare)
        Assert.False(cls.IsFelica)
        Assert.Equal("MIFARE Classic 1K", cls.CardType)
        Assert.Equal("04A2243C", cls.UID)
    End Sub

    <Fact>
    Public Sub SetsNeitherFlagForAnotherCard()
        Card.PutOnReader("3B 88 80 01 00 00 00 00 33 81 81 00 3A", "01 02 03 04")
        Dim cls As New clsWinSCard With {.Timeout_MilliSecond = 3000}
        Assert.True(cls.getCardID(), cls.ErrorMsg)
        Assert.False(cls.IsFelica)
        Assert.False(cls.IsMifare)
    End Sub

    <Fact>
    Public Sub FailsAfterTimeoutOnEmptyReader()
        Card.PutOnReader()
        Dim cls As New clsWinSCard With {.Timeout_MilliSecond = 500}
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Assert.False(cls.getCardID())
        Assert.InRange(watch.ElapsedMilliseconds, 450, 2500)
        Assert.Contains("時間内にカードがかざされませんでした", cls.ErrorMsg)
        Assert.Contains("8010000A", cls.ErrorMsg)
    End Sub

    <Theory>
    <InlineData(Nothing, "8010002E")>
    <InlineData(FELICA_ATR & vbLf & "01 2E 4C 7A 1B 2C 3D 4E", "6A81")>
    Public Sub FailsWithCodeOfFailedStep(ByVal cardFile As String, ByVal code As String)
        Card.PutOnReader(If(cardFile Is Nothing, Nothing, cardFile.Split(ControlChars.Lf)))
        Dim cls As New clsWinSCard With {.Timeout_MilliSecond = 3000}
        Assert.False(cls.getCardID())
        Assert.Contains(code, cls.ErrorMsg)
    End Sub

End Class
