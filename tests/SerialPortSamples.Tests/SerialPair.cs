using System;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Threading;
using System.Windows.Forms;
using ComPort;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SerialPortSamples.Tests
{
    /// <summary>
    /// A socat pty pair in a new temporary folder: NAME there is the program's port, and the far end
    /// NAME.peer is opened here as Peer, with stubs/ComPort's patches installed in this process.
    /// </summary>
    public sealed class SerialPair : IDisposable
    {
        readonly Process socat;

        public string Folder { get; }
        public SerialPort Peer { get; }

        public SerialPair(string name)
        {
            SerialPortPatches.Install();
            Folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Folder);
            socat = Process.Start(new ProcessStartInfo("socat", $"pty,link={name},raw,echo=0 pty,link={name}.peer,raw,echo=0")
            {
                WorkingDirectory = Folder,
                UseShellExecute = false,
            });
            WaitFor(() => File.Exists(Path.Combine(Folder, name)) && File.Exists(Path.Combine(Folder, name + ".peer")));
            Peer = new SerialPort(Path.Combine(Folder, name + ".peer"), 9600) { ReadTimeout = 10000 };
            Peer.Open();
        }

        public byte[] ReadBytes(int count)
        {
            var buffer = new byte[count];
            for (int read = 0; read < count;)
            {
                read += Peer.Read(buffer, read, count - read);
            }
            return buffer;
        }

        /// <summary>Pumps this thread's window messages until the condition holds; false after 10 s.</summary>
        public static bool WaitFor(Func<bool> condition)
        {
            var watch = Stopwatch.StartNew();
            while (!condition())
            {
                if (watch.ElapsedMilliseconds > 10000)
                {
                    return false;
                }
                Application.DoEvents();
                Thread.Sleep(10);
            }
            return true;
        }

        public void Dispose()
        {
            Peer.Close();
            socat.Kill();
            socat.WaitForExit();
            Directory.Delete(Folder, true);
        }
    }
}
