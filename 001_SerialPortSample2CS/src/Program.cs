/*
 * Opens COM1 at 9600 baud with 8 data bits, no parity and one stop bit, then leaves the port's
 * DataReceived event to read incoming bytes, decode them as Shift_JIS and print them. Main blocks
 * on a key press while the handler runs on the thread the port raises events on, then closes the
 * port.
 */
using System;
using System.IO.Ports; // SerialPortクラスを利用するため

// 参照マネージャで「System」と「System.IO.Ports」にチェックを入れる

namespace SerialPortSample2_CS
{
    /// <summary>
    /// Each event reads at most 1024 bytes, so a longer burst is split over several events, and a
    /// two-byte Shift_JIS character cut between reads can decode wrongly.
    /// </summary>
    class Program
    {
        /// <summary>
        /// The handler is attached before Open, so it is already in place when the first bytes
        /// arrive.
        /// </summary>
        static void Main(string[] args)
        {
            // シリアルポートの設定
            SerialPort serialPort = new SerialPort("COM1", 9600, Parity.None, 8, StopBits.One); 

            // シリアルポートのイベントハンドラの登録
            serialPort.DataReceived += new SerialDataReceivedEventHandler(SerialPort_DataReceived);

            // シリアルポートをオープン
            serialPort.Open();

            // シリアルポートをイネーブル
            serialPort.DtrEnable = true;
            // DTR and RTS are raised after Open to signal readiness to the device, since no
            // handshake mode is set to drive them.
            serialPort.RtsEnable = true;

            // キー入力待ち
            Console.ReadLine();

            // シリアルポートをクローズ
            serialPort.Close();
            // Close stops further DataReceived events before Dispose releases the port object.
            serialPort.Dispose();
        }

        /// <summary>
        /// DataReceivedイベントハンドラ
        /// </summary>
        /// <param name="sender">イベント送信元</param>
        /// <param name="e">イベント</param>
        private static void SerialPort_DataReceived(object sender,
                                                    SerialDataReceivedEventArgs e)
        {
            // シリアルポートのインスタンスを取得
            SerialPort serialPort = (SerialPort)sender;

            // 受信データのバッファー
            byte[] recvbuf = new byte[1024];
            
            // シリアルポートから1024バイトのデータを受信
            int recvbyte = serialPort.Read(recvbuf, 0, 1024);

            // 書き込んだバッファを文字列に変換
            // C#では内部で文字列はUTF-16で処理されているため
            // Shift_JISで文字を解釈してUni-Codeにデコード
            string text
                = System.Text.Encoding.GetEncoding("Shift_JIS").GetString(recvbuf,
                                                                          0, 
                                                                          recvbyte);
            // コンソールに出力する
            Console.WriteLine(text);
        }
    }
}
