/*
 * Acts as a one-shot serial server: it opens COM1, reads one line from the client, and replies
 * with the current local time if that line is "HELLO" in any letter case, or with "ERROR"
 * otherwise. It then releases the port and waits for Enter before exiting.
 */
using System; // Console
using System.IO.Ports; // SerialPort

namespace SerialPortSample1_CS_Server {
    class Program {
        static void Main(string[] args) {
            // Both ends must use the same settings: 9600 baud, 8 data bits, no parity, one stop
            // bit.
            var serialPort = new SerialPort(
                "COM1",
                9600,
                Parity.None,
                8,
                StopBits.One
            );

            // The handshake lines are asserted only after the port is open.
            serialPort.Open();
            serialPort.DtrEnable = true;
            serialPort.RtsEnable = true;

            // クライアントから受信したメッセージを取得する
            string messageFromClient = serialPort.ReadLine();
            // ReadLine blocks until a newline arrives, with no timeout by default.
            Console.WriteLine("クライアントから受信したメッセージ: \"" + messageFromClient + "\"");

            // Any extra character, such as a trailing carriage return or space, makes the match
            // fail and yields "ERROR".
            string messageToClient;

            // クライアントから受信したメッセージに応じて、クライアントに送信するメッセージを決定する
            if (messageFromClient.ToUpper() == "HELLO")
            {
                // This is local time in a 24-hour format with milliseconds.
                messageToClient = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff");
            }
            else
            {
                messageToClient = "ERROR";
            }

            // クライアントにメッセージを送信する
            serialPort.WriteLine(messageToClient);
            Console.WriteLine("クライアントに送信したメッセージ: \"" + messageToClient + "\"");

            serialPort.Close();
            serialPort.Dispose();

            Console.WriteLine("何かキーを押すと終了します。");
            // This keeps the console window open until Enter is pressed.
            Console.ReadLine();
        }
    }
}
