// Stand-in for the photocell measuring units (START unit 0, GOAL unit 1) that 004 polls on COM2.
// Usage: mono PhotocellUnit.exe PORT, where PORT is the far end of the socat pair whose other end is
// COM2. It answers 004's commands from its own clock (seconds and milliseconds since it started)
// and the passes recorded so far; a line typed on standard input records a pass of that unit
// ("0" start, "1" goal). Each frame begins with its length byte; 16-bit numbers go low byte first.
//   AN 03 'A' 'N'               -> RN 07 'R' 'N' ms sec                  the clock now
//   AL 04 'A' 'L' unit          -> RL 06 'R' 'L' unit count              passes recorded
//   AT 06 'A' 'T' unit pass     -> RT 0A 'R' 'T' unit pass ms sec        clock at that pass (0 first),
//                                  pass FF FF and time FF FF FF FF when there is none
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace PhotocellUnit
{
    static class Program
    {
        static readonly Stopwatch clock = Stopwatch.StartNew();
        static readonly List<TimeSpan>[] passes = { new List<TimeSpan>(), new List<TimeSpan>() };

        static void Main(string[] args)
        {
            // One stream a direction: Mono's FileStream writes what it has read back out with a reply.
            using (var input = new FileStream(args[0], FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var output = new FileStream(args[0], FileMode.Open, FileAccess.Write, FileShare.ReadWrite))
            {
                new Thread(() => Answer(input, output)) { IsBackground = true }.Start();
                string line;
                while ((line = Console.ReadLine()) != null)
                {
                    int unit;
                    if (int.TryParse(line.Trim(), out unit) && unit >= 0 && unit < passes.Length)
                    {
                        lock (passes)
                        {
                            TimeSpan at = clock.Elapsed;
                            passes[unit].Add(at);
                            Console.WriteLine("unit {0} pass {1} at {2}.{3:000} s", unit, passes[unit].Count - 1, (int)at.TotalSeconds, at.Milliseconds);
                        }
                    }
                }
            }
        }

        static void Answer(Stream input, Stream output)
        {
            while (true)
            {
                byte[] frame = new byte[Math.Max((int)ReadExactly(input, 1)[0], 1)];
                Array.Copy(ReadExactly(input, frame.Length - 1), 0, frame, 1, frame.Length - 1);
                byte[] reply = Reply(frame);
                if (reply != null)
                {
                    reply[0] = (byte)reply.Length;
                    output.Write(reply, 0, reply.Length);
                    output.Flush();
                }
            }
        }

        static byte[] Reply(byte[] frame)
        {
            if (frame.Length == 3 && frame[1] == 'A' && frame[2] == 'N')
            {
                return Join(new byte[] { 0, (byte)'R', (byte)'N' }, Time(clock.Elapsed));
            }
            if (frame.Length == 4 && frame[1] == 'A' && frame[2] == 'L')
            {
                return Join(new byte[] { 0, (byte)'R', (byte)'L', frame[3] }, Word(Passes(frame[3]).Count));
            }
            if (frame.Length == 6 && frame[1] == 'A' && frame[2] == 'T')
            {
                int pass = frame[4] | frame[5] << 8;
                List<TimeSpan> unitPasses = Passes(frame[3]);
                byte[] head = { 0, (byte)'R', (byte)'T', frame[3] };
                if (pass < unitPasses.Count)
                {
                    return Join(head, Word(pass), Time(unitPasses[pass]));
                }
                return Join(head, new byte[] { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF });
            }
            Console.Error.WriteLine("unknown frame: " + BitConverter.ToString(frame));
            return null;
        }

        static List<TimeSpan> Passes(byte unit)
        {
            lock (passes)
            {
                return unit < passes.Length ? new List<TimeSpan>(passes[unit]) : new List<TimeSpan>();
            }
        }

        // ms then sec, as the units' clock counts them; seconds wrap at 65536.
        static byte[] Time(TimeSpan at)
        {
            return Join(Word(at.Milliseconds), Word((int)at.TotalSeconds));
        }

        static byte[] Word(int value)
        {
            return new[] { (byte)value, (byte)(value >> 8) };
        }

        static byte[] Join(params byte[][] parts)
        {
            var joined = new List<byte>();
            foreach (byte[] part in parts)
            {
                joined.AddRange(part);
            }
            return joined.ToArray();
        }

        static byte[] ReadExactly(Stream port, int count)
        {
            var buffer = new byte[count];
            for (int read = 0; read < count;)
            {
                int n = port.Read(buffer, read, count - read);
                if (n == 0)
                {
                    throw new EndOfStreamException();
                }
                read += n;
            }
            return buffer;
        }
    }
}
