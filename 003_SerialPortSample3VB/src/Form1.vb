' Runs a simple chat over a serial port: Form1_Load opens COM1, the send button writes each
' message as a two-byte length header followed by its Shift_JIS bytes, and the DataReceived
' handler reassembles those frames. Received bytes pile up in readBuffer, with readBufferLength
' counting the valid bytes at its front, so a frame split across several events is decoded only
' once it is complete. The handler runs off the UI thread, so decoded text reaches the chat box
' through BeginInvoke and AppendMessage.
Imports System
Imports System.Text
Imports System.IO.Ports

Public Class Form1
    'メモリに置かれるSerialPort
    Private port As SerialPort
    '受信データのバッファ
    Private readBuffer As Byte() = New Byte(1024) {}
    '受信バッファに格納されているデータ数
    Private readBufferLength As Integer

    'ランタイムにより使用されるコンストラクタ
    Public Sub New()
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Matches AppendMessage so the receive handler can queue it onto the UI thread.
    ''' </summary>
    Private Delegate Sub AppendMessageDelegate(ByVal mes As String)

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '送受信用のSerialPortオブジェクトを作成（COM1を9600bps, パリティ無し, データビット8, ストップビット1に設定）
        port = New SerialPort("COM1", 9600, Parity.None, 8, StopBits.One)
        'データを受信したときのイベントハンドラを追加
        AddHandler port.DataReceived, AddressOf SerialPort_DataReceived
        'シリアルポートを開く
        port.Open()
        'DTR, RTSを設定（'DTREnable=true'や'RTSEnable=true'をしないと通信できないデバイスもある）
        port.DtrEnable = True
        port.RtsEnable = True
    End Sub


    Private Sub Form1_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        'シリアルポートを閉じる
        port.Close()
        port.Dispose()
    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim mes As String

        mes = txtMessege.Text.Trim()
        ' Empty or whitespace-only input sends nothing.
        If mes = "" Then
            Exit Sub
        End If

        'Shift JISを用いて文字列をバイト型配列に変換
        Dim buf As Byte() = Encoding.GetEncoding("Shift_JIS").GetBytes(mes)
        Dim len As Short = CShort(buf.Length)
        ' The header is written in the machine's byte order, and the receiver reads it back with
        ' ToInt16 at offset 0, so a 5-byte message goes out as 7 bytes.
        port.Write(BitConverter.GetBytes(len), 0, 2)
        port.Write(buf, 0, len)
        txtChat.AppendText("自分: " & mes & ControlChars.Cr & ControlChars.Lf)
        txtMessege.Text = ""
    End Sub

    'データを受信したときに呼ばれる
    Private Sub SerialPort_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        'データ受信
        Dim recvLength As Integer = port.Read(readBuffer, readBufferLength, readBuffer.Length - readBufferLength)
        If 0 = recvLength Then
            'データが0バイトの時は何もしない
            Return
        End If
        'データ受信バッファー長を更新
        readBufferLength += recvLength

        If readBufferLength < 2 Then
            'ヘッダー分のデータがない
            Return
        End If

        ' Decodes every complete frame already buffered; each pass shifts the leftover bytes to
        ' the front, so the next header is always at index 0, and stops while no whole header is
        ' buffered.
        Do While readBufferLength >= 2
            'データ長を取得
            Dim len As Short = BitConverter.ToInt16(readBuffer, 0)

            If len < 0 Then
                'データ長が不正なので、受信済みデータを破棄する
                readBufferLength = 0
                Return
            End If

            ' A frame needs 2 header bytes plus len payload bytes, so with len 5 and only 4 bytes
            ' buffered it waits for the next event. It first enlarges the buffer if 7 bytes would
            ' not fit.
            If readBufferLength < len + 2 Then
                'データが足りない
                If readBuffer.Length < len + 2 Then
                    'バッファーが小さいので、バイトを拡張する
                    Dim newBuffer As Byte() = New Byte(len + 2) {}
                    ' Keeps the partial frame at the front, so the next Read appends after
                    ' readBufferLength.
                    Array.Copy(readBuffer, newBuffer, readBuffer.Length)
                    readBuffer = newBuffer
                End If
                Return
            End If

            'データを変換
            Dim str As String = Encoding.GetEncoding("Shift_JIS").GetString(readBuffer, 2, len)

            '受信済みバッファを空ける
            Array.Copy(readBuffer, 2 + len, readBuffer, 0, readBufferLength - 2 - len)
            '受信済みデータ分を減らす
            readBufferLength -= 2 + len
            '表示
            Me.BeginInvoke(New AppendMessageDelegate(AddressOf AppendMessage), str)
        Loop
    End Sub

    ''' <summary>
    ''' Reached through BeginInvoke, so it runs on the UI thread and may update txtChat.
    ''' </summary>
    Private Sub AppendMessage(ByVal mes As String)
        '表示
        txtChat.AppendText("相手: " & mes & ControlChars.Cr & ControlChars.Lf)
    End Sub

End Class
