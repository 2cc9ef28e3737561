'  stubs/winscard のカードリーダーにカードを置く: 引数はカードファイルの各行。
'  引数なし: カードのない空のカードリーダー、Nothing: カードリーダーを外す (WINSCARD_CARD を消す)
Friend Module Card

    Friend Sub PutOnReader(ByVal ParamArray lines As String())
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "nfcpcsc-card.txt")
        ' Deleting first keeps an earlier test's card file from being reused when no lines are
        ' given.
        IO.File.Delete(path)
        If lines IsNot Nothing AndAlso lines.Length > 0 Then IO.File.WriteAllLines(path, lines)
        Environment.SetEnvironmentVariable("WINSCARD_CARD", If(lines Is Nothing, Nothing, path))
    End Sub

End Module
