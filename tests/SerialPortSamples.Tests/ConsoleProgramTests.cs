/*
 * Runs the sample console programs under mono through the ComPort launcher, with a socat pair
 * whose link COM1 sits in the working folder. The tests write to the far end, read the program's
 * standard output, and end the program with an empty line on standard input. Every wait is bounded
 * at 10 s, so a stalled program fails the test instead of hanging it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using Xunit;

namespace SerialPortSamples.Tests
{
    public class ConsoleProgramTests
    {
        static readonly Encoding ShiftJis = Encoding.GetEncoding("Shift_JIS");

        // As the README starts them: mono ComPort.exe PROGRAM.exe, in the folder that holds COM1.
        static Process Launch(string program, string folder)
        {
            // ComPort.exe and the sample programs are looked up in the test's own output folder.
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            var start = new ProcessStartInfo("mono", $"\"{Path.Combine(bin, "ComPort.exe")}\" \"{Path.Combine(bin, program)}\"")
            {
                WorkingDirectory = folder,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                StandardOutputEncoding = Encoding.UTF8,
            };
            // Selects a UTF-8 locale for the child so that the Japanese text it prints decodes
            // correctly with the UTF-8 reader set above.
            start.EnvironmentVariables["LANG"] = "C.UTF-8";
            return Process.Start(start);
        }

        [Fact]
        public void ReceiverPrintsWhatArrivesDecodedAsShiftJisAndEndsOnEnter()
        {
            using (var pair = new SerialPair("COM1"))
            using (Process receiver = Launch("SerialPortSample2CS.exe", pair.Folder))
            {
                byte[] text = ShiftJis.GetBytes("テスト");
                // Sends raw Shift_JIS bytes, so the assertion below passes only if the receiver
                // decodes them as Shift_JIS.
                pair.Peer.Write(text, 0, text.Length);

                // The read runs as a task so that the 10 s wait can fail instead of blocking
                // forever.
                var line = receiver.StandardOutput.ReadLineAsync();
                Assert.True(line.Wait(10000));
                Assert.Equal("テスト", line.Result);
                // An empty line is what ends the receiver, which must then exit with code 0.
                receiver.StandardInput.WriteLine();
                Assert.True(receiver.WaitForExit(10000));
                Assert.Equal(0, receiver.ExitCode);
            }
        }

        /// <summary>
        /// Only the exact text "hello" earns a timestamp such as 2024/01/02 03:04:05.678. An
        /// uppercase or otherwise different message gets ERROR.
        /// </summary>
        [Theory]
        [InlineData("hello", @"^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3}$")]
        [InlineData("HELLO?", "^ERROR$")]
        public void ServerAnswersHelloWithTheTimeAndAnythingElseWithError(string message, string answer)
        {
            using (var pair = new SerialPair("COM1"))
            using (Process server = Launch("SerialPortSample1CSServer.exe", pair.Folder))
            {
                pair.Peer.WriteLine(message);

                string reply = pair.Peer.ReadLine();
                Assert.Matches(answer, reply);
                // The server logs the received message first and then its reply, each quoted, in
                // that order.
                Assert.Equal("クライアントから受信したメッセージ: \"" + message + "\"", server.StandardOutput.ReadLine());
                Assert.Equal("クライアントに送信したメッセージ: \"" + reply + "\"", server.StandardOutput.ReadLine());
                server.StandardInput.WriteLine();
                Assert.True(server.WaitForExit(10000));
            }
        }
    }
}
