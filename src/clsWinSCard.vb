'  PC/SC (winscard.dll) でカードリーダー上の IC カードの種類と ID を読み込む
Public Class clsWinSCard

    Private Const SCARD_S_SUCCESS As Integer = 0
    Private Const SCARD_E_TIMEOUT As Integer = &H8010000A
    Private Const SCARD_SCOPE_USER As Integer = 0
    Private Const SCARD_STATE_EMPTY As Integer = &H10
    Private Const SCARD_SHARE_SHARED As Integer = 2
    Private Const SCARD_PROTOCOL_T0_T1 As Integer = 3
    Private Const SCARD_LEAVE_CARD As Integer = 0

    '  非接触ストレージカードの ATR (PC/SC Part 3) の先頭 12 バイト。続く 3 バイトが規格とカード名
    Private Const ATR_STORAGE_CARD As String = "3B8F8001804F0CA000000306"
    ''' <summary>
    ''' Keys are the three ATR bytes after the prefix, written as six hex digits at positions 24 to
    ''' 29. For example, the 1K entry matches bytes 03 00 01. A key starting with 11 is what sets
    ''' IsFelica below.
    ''' </summary>
    Private Shared ReadOnly CardNames As New Dictionary(Of String, String) From {
        {"11003B", "FeliCa"},
        {"030001", "MIFARE Classic 1K"},
        {"030002", "MIFARE Classic 4K"},
        {"030003", "MIFARE Ultralight"},
        {"030026", "MIFARE Mini"}}

    ''' <summary>
    ''' Ansi matches the A-suffixed reader functions, and rgbAtr is created with 36 bytes where it
    ''' is used, to match SizeConst.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure SCARD_READERSTATE
        Public szReader As String
        Public pvUserData As IntPtr
        Public dwCurrentState As Integer
        Public dwEventState As Integer
        Public cbAtr As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36)> Public rgbAtr As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure SCARD_IO_REQUEST
        Public dwProtocol As Integer
        Public cbPciLength As Integer
    End Structure

    Private Declare Ansi Function SCardEstablishContext Lib "winscard.dll" (ByVal dwScope As Integer, ByVal pvReserved1 As IntPtr, ByVal pvReserved2 As IntPtr, ByRef phContext As IntPtr) As Integer
    Private Declare Ansi Function SCardReleaseContext Lib "winscard.dll" (ByVal hContext As IntPtr) As Integer
    Private Declare Ansi Function SCardListReaders Lib "winscard.dll" Alias "SCardListReadersA" (ByVal hContext As IntPtr, ByVal mszGroups As IntPtr, <Out()> ByVal mszReaders As Byte(), ByRef pcchReaders As Integer) As Integer
    Private Declare Ansi Function SCardGetStatusChange Lib "winscard.dll" Alias "SCardGetStatusChangeA" (ByVal hContext As IntPtr, ByVal dwTimeout As Integer, <[In](), Out()> ByVal rgReaderStates As SCARD_READERSTATE(), ByVal cReaders As Integer) As Integer
    Private Declare Ansi Function SCardConnect Lib "winscard.dll" Alias "SCardConnectA" (ByVal hContext As IntPtr, ByVal szReader As String, ByVal dwShareMode As Integer, ByVal dwPreferredProtocols As Integer, ByRef phCard As IntPtr, ByRef pdwActiveProtocol As Integer) As Integer
    Private Declare Ansi Function SCardTransmit Lib "winscard.dll" (ByVal hCard As IntPtr, ByRef pioSendPci As SCARD_IO_REQUEST, ByVal pbSendBuffer As Byte(), ByVal cbSendLength As Integer, ByVal pioRecvPci As IntPtr, <Out()> ByVal pbRecvBuffer As Byte(), ByRef pcbRecvLength As Integer) As Integer
    Private Declare Ansi Function SCardDisconnect Lib "winscard.dll" (ByVal hCard As IntPtr, ByVal dwDisposition As Integer) As Integer

    'カードがかざされるまで待つ時間 (ミリ秒)
    Public Property Timeout_MilliSecond As Integer
    ''' <summary>
    ''' Set only when the ATR matches a CardNames entry, so a card outside that table leaves both
    ''' flags at their previous values.
    ''' </summary>
    Public Property IsFelica As Boolean
    Public Property IsMifare As Boolean
    Public Property CardType As String = ""
    Public Property IDm As String = ""
    Public Property PMm As String = ""
    Public Property UID As String = ""
    Public Property ErrorMsg As String = ""

    '  最初のカードリーダーにカードがかざされるのを待ち、カードの種類と ID を読み込む
    '  失敗した場合は False を返し、ErrorMsg に理由を設定する
    Public Function getCardID() As Boolean
        Dim hContext As IntPtr
        ' A failed context returns before the Try, so SCardReleaseContext runs only for a context
        ' that was established.
        Dim ret As Integer = SCardEstablishContext(SCARD_SCOPE_USER, IntPtr.Zero, IntPtr.Zero, hContext)
        If ret <> SCARD_S_SUCCESS Then Return Fail("PC/SC のコンテキストを確立できません", Hex(ret))
        Try
            Dim length As Integer
            ' The first call, with no buffer, only reports the needed size in length. Math.Max
            ' keeps the array at least one byte long when that size is 0.
            ret = SCardListReaders(hContext, IntPtr.Zero, Nothing, length)
            Dim readers(Math.Max(length, 1) - 1) As Byte
            If ret = SCARD_S_SUCCESS Then ret = SCardListReaders(hContext, IntPtr.Zero, readers, length)
            If ret <> SCARD_S_SUCCESS Then Return Fail("カードリーダーが見つかりません", Hex(ret))
            Dim states() As SCARD_READERSTATE = {New SCARD_READERSTATE With {
                .szReader = Text.Encoding.Default.GetString(readers).Split(ControlChars.NullChar)(0),
                .dwCurrentState = SCARD_STATE_EMPTY,
                .rgbAtr = New Byte(35) {}}}
            ret = SCardGetStatusChange(hContext, Timeout_MilliSecond, states, 1)
            ' Checked before the general failure so that a timeout gets its own message with code
            ' 8010000A.
            If ret = SCARD_E_TIMEOUT Then Return Fail("時間内にカードがかざされませんでした", Hex(ret))
            If ret <> SCARD_S_SUCCESS Then Return Fail("カードリーダーの状態を取得できません", Hex(ret))
            Dim hCard As IntPtr
            Dim protocol As Integer
            ' The protocol the reader picks is kept and passed to each GetData call for the send
            ' PCI.
            ret = SCardConnect(hContext, states(0).szReader, SCARD_SHARE_SHARED, SCARD_PROTOCOL_T0_T1, hCard, protocol)
            If ret <> SCARD_S_SUCCESS Then Return Fail("カードに接続できません", Hex(ret))
            Try
                Dim atr As String = ToHex(states(0).rgbAtr, states(0).cbAtr)
                Dim name As String = Nothing
                ' The ATR hex must start with the 24-digit prefix and hold at least 30 digits
                ' before Substring(24, 6) is read. Any other card still returns True with type and
                ' IDs untouched; for example, an ATR starting 3B88 fails the prefix test.
                If Not atr.StartsWith(ATR_STORAGE_CARD) OrElse atr.Length < 30 OrElse
                    Not CardNames.TryGetValue(atr.Substring(24, 6), name) Then Return True
                CardType = name
                ' FeliCa ATR bytes 11 00 3B give the key 11003B, whose first two digits are 11.
                IsFelica = atr.Substring(24, 2) = "11"
                IsMifare = Not IsFelica
                ' P1 0 reads the UID or IDm, and P1 1 reads the PMm. AndAlso skips the PMm read
                ' when IDm fails, leaving that failure's ErrorMsg.
                If IsMifare Then Return GetData(hCard, protocol, 0, "UID", UID)
                Return GetData(hCard, protocol, 0, "IDm", IDm) AndAlso GetData(hCard, protocol, 1, "PMm", PMm)
            Finally
                ' Runs on every return after a successful connect, including the True return for
                ' unknown cards.
                SCardDisconnect(hCard, SCARD_LEAVE_CARD)
            End Try
        Finally
            SCardReleaseContext(hContext)
        End Try
    End Function

    '  GET DATA コマンド (FF CA P1 00 00) の応答からステータス (90 00) を除いたものを value に設定する
    Private Function GetData(ByVal hCard As IntPtr, ByVal protocol As Integer, ByVal p1 As Byte, ByVal name As String, ByRef value As String) As Boolean
        ' cbPciLength 8 is the size of this structure: two 4-byte Integers.
        Dim pci As New SCARD_IO_REQUEST With {.dwProtocol = protocol, .cbPciLength = 8}
        ' 258 bytes hold up to 256 data bytes plus the two status bytes. length goes in as this
        ' capacity and comes back as the count received.
        Dim recv(257) As Byte
        Dim length As Integer = recv.Length
        Dim ret As Integer = SCardTransmit(hCard, pci, New Byte() {&HFF, &HCA, p1, 0, 0}, 5, IntPtr.Zero, recv, length)
        If ret <> SCARD_S_SUCCESS Then Return Fail(name & " の読み込みに失敗しました", Hex(ret))
        Dim answer As String = ToHex(recv, length)
        ' The last two bytes are the status word. Anything other than 90 00 becomes the error
        ' code, for example 6A81.
        If Not answer.EndsWith("9000") Then Return Fail(name & " の読み込みでカードがエラーを返しました", Right(answer, 4))
        ' For example, the response 01 2E 4C 7A 1B 2C 3D 4E 90 00 gives 012E4C7A1B2C3D4E.
        value = answer.Substring(0, answer.Length - 4)
        Return True
    End Function

    ''' <summary>
    ''' Converts only the first count bytes. BitConverter gives 01-2E-4C, and removing the dashes
    ''' gives 012E4C.
    ''' </summary>
    Private Shared Function ToHex(ByVal bytes As Byte(), ByVal count As Integer) As String
        Return BitConverter.ToString(bytes, 0, count).Replace("-", "")
    End Function

    ''' <summary>
    ''' Always returns False so callers can write Return Fail(...). code is Hex(ret), for example
    ''' 8010000A, or a status word.
    ''' </summary>
    Private Function Fail(ByVal message As String, ByVal code As String) As Boolean
        ErrorMsg = "[エラー] " & message & " (コード: " & code & ")"
        Return False
    End Function

End Class
