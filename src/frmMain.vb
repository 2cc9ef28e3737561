''' <summary>
''' Reads a contactless IC card's identifiers without blocking the form, and appends the result to a
''' text box. A button click starts a background thread running Thread_PCSC. That thread passes
''' every control change back to the form's thread through Invoke, using the delegates declared
''' here. The button is disabled while the read runs, and is re-enabled only after the text has been
''' appended and scrolled.
''' </summary>
Public Class frmMain

    '  スレッドから TextBox や Button を操作した場合に例外エラーが発生する

    'このエラーを回避するには Control.Invoke メソッドによってデリゲートを作成する

    'デリゲートを作成する
    Public Delegate Sub txtMessage_Text_Delegate(ByVal value As String)
    Public Delegate Sub txtMessage_Scroll_Delegate()
    Public Delegate Sub btnCardID_Enable_Delegate(ByVal value As Boolean)

    ' TextBox に文字列を追記する
    Private Sub txtMessage_Text(ByVal value As String)
        Me.txtMessage.Text &= value
    End Sub

    ' TextBox の一番下にスクロールする
    Private Sub txtMessage_Scroll()
        ' Putting the caret after the last character is what makes ScrollToCaret bring the final
        ' line into view.
        Me.txtMessage.SelectionStart = Me.txtMessage.Text.Length
        Me.txtMessage.Focus()
        Me.txtMessage.ScrollToCaret()
    End Sub

    ' btnCardID の使用設定
    Private Sub btnCardID_Enable(ByVal value As Boolean)
        Me.btnCardID.Enabled = value
    End Sub

    '  ICカード上のカード情報を物理アドレス (消去不能な固有の ID) を読み込む
    Private Sub Thread_PCSC()
        Dim cls As New clsWinSCard
        ' Stays empty when the read succeeds but the card is neither FeliCa nor MIFARE, so only a
        ' newline is appended.
        Dim result As String = ""
        'デリゲートを作成する
        Dim d_txtMessage_Text As New txtMessage_Text_Delegate(AddressOf txtMessage_Text)
        Dim d_txtMessage_Scroll As New txtMessage_Scroll_Delegate(AddressOf txtMessage_Scroll)
        Dim d_btnCardID_Enable As New btnCardID_Enable_Delegate(AddressOf btnCardID_Enable)

        'Invoke メソッド を使用して別スレッドから操作する
        '  btnCardID の利用を無効する
        Me.Invoke(d_btnCardID_Enable, False)
        'タイムアウトの設定
        cls.Timeout_MilliSecond = 3000
        '  カードの種類、物理アドレスを取得する
        If cls.getCardID() Then
            If cls.IsFelica = True Then
                result = _
                    "[カードの種類] " & cls.CardType & vbNewLine & _
                    "[IDm] " & cls.IDm & vbNewLine & _
                    "[PMm] " & cls.PMm
            ElseIf cls.IsMifare = True Then
                result = _
                    "[カードの種類] " & cls.CardType & vbNewLine & _
                    "[UID] " & cls.UID
            End If
            'デリゲートによってメソッドをコールする
            Me.Invoke(d_txtMessage_Text, result & vbNewLine)
        Else
            'デリゲートによってメソッドをコールする
            Me.Invoke(d_txtMessage_Text, cls.ErrorMsg & vbNewLine)
        End If
        Me.Invoke(d_txtMessage_Scroll)
        'Invoke メソッド を使用して別スレッドから操作する
        '  btnCardID の利用を有効にする
        Me.Invoke(d_btnCardID_Enable, True)
    End Sub

    '  ICカード上のカード情報を物理アドレス (消去不能な固有の ID) を読み込む
    Private Sub btnCardID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCardID.Click
        '  スレッドの設定
        Dim t As New System.Threading.Thread(AddressOf Thread_PCSC)
        ' As a background thread, it does not keep the process running if the form closes during a
        ' read.
        t.IsBackground = True
        'スレッドの開始
        t.Start()
    End Sub

End Class
