<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class frmMainTests

    <Fact>
    Public Sub ButtonShowsTypeAndIdsOfFelicaCard()
        ' The ATR of a FeliCa card, followed by the IDm and PMm that the log is expected to show.
        Card.PutOnReader("3B 8F 80 01 80 4F 0C A0 00 00 03 06 11 00 3B 00 00 00 00 42", "01 2E 4C 7A 1B 2C 3D 4E", "03 01 4B 02 4F 49 93 FF")
        Using form As New frmMain()
            form.Show()
            Dim button As Button = CType(form.Controls("btnCardID"), Button)
            Dim log As Control = form.Controls("txtMessage")
            button.PerformClick()
            Dim limit As Date = Now.AddSeconds(10)
            ' DoEvents lets the click's work update the form. Waiting ends when the log has text
            ' and the button is enabled again, or after ten seconds.
            Do While (log.Text = "" OrElse Not button.Enabled) AndAlso Now < limit
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            Assert.Equal("[カードの種類] FeliCa" & vbNewLine & "[IDm] 012E4C7A1B2C3D4E" & vbNewLine & "[PMm] 03014B024F4993FF" & vbNewLine, log.Text)
            Assert.True(button.Enabled)
        End Using
    End Sub

End Class
