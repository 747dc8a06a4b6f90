// Stand-in for the Windows serial driver under Mono: patches System.IO.Ports.SerialPort (with Harmony)
// so that a pty, one end of a socat pair, serves as a COM port:
// - a device without modem lines (a pty) does not fail Open or DtrEnable/RtsEnable;
// - ReceivedBytesThreshold keeps its value per port (Mono's throws NotImplementedException);
// - DataReceived is raised, as Windows does, when new bytes have arrived and BytesToRead reaches
//   ReceivedBytesThreshold (Mono never raises it).
using System;
using System.IO;
using System.IO.Ports;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using HarmonyLib;

namespace ComPort
{
    public static class SerialPortPatches
    {
        static readonly ConditionalWeakTable<SerialPort, StrongBox<int>> thresholds = new ConditionalWeakTable<SerialPort, StrongBox<int>>();
        static readonly MethodInfo onDataReceived = AccessTools.Method(typeof(SerialPort), "OnDataReceived", new[] { typeof(SerialDataReceivedEventArgs) });
        static bool installed;

        /// <summary>Installs the patches in this AppDomain; a second call does nothing.</summary>
        public static void Install()
        {
            lock (thresholds)
            {
                if (installed)
                {
                    return;
                }
                var harmony = new Harmony("ComPort");
                harmony.Patch(AccessTools.Method("System.IO.Ports.SerialPortStream:SetSignal"), finalizer: Patch(nameof(IgnoreMissingModemLines)));
                harmony.Patch(AccessTools.PropertyGetter(typeof(SerialPort), "ReceivedBytesThreshold"), prefix: Patch(nameof(GetThreshold)));
                harmony.Patch(AccessTools.PropertySetter(typeof(SerialPort), "ReceivedBytesThreshold"), prefix: Patch(nameof(SetThreshold)));
                harmony.Patch(AccessTools.Method(typeof(SerialPort), "Open"), postfix: Patch(nameof(StartWatching)));
                installed = true;
            }
        }

        static HarmonyMethod Patch(string name)
        {
            return new HarmonyMethod(typeof(SerialPortPatches), name);
        }

        static Exception IgnoreMissingModemLines(Exception __exception)
        {
            return __exception is IOException ? null : __exception;
        }

        static bool GetThreshold(SerialPort __instance, ref int __result)
        {
            __result = Threshold(__instance).Value;
            return false;
        }

        static bool SetThreshold(SerialPort __instance, int value)
        {
            Threshold(__instance).Value = value;
            return false;
        }

        static StrongBox<int> Threshold(SerialPort port)
        {
            return thresholds.GetValue(port, p => new StrongBox<int>(1));
        }

        static void StartWatching(SerialPort __instance)
        {
            SerialPort port = __instance;
            new Thread(() => Watch(port)) { IsBackground = true }.Start();
        }

        static void Watch(SerialPort port)
        {
            var args = (SerialDataReceivedEventArgs)Activator.CreateInstance(typeof(SerialDataReceivedEventArgs),
                BindingFlags.NonPublic | BindingFlags.Instance, null, new object[] { SerialData.Chars }, null);
            int seen = 0;
            try
            {
                while (port.IsOpen)
                {
                    int count = port.BytesToRead;
                    if (count > seen && count >= Threshold(port).Value)
                    {
                        onDataReceived.Invoke(port, new object[] { args });
                        count = port.BytesToRead;
                    }
                    seen = count;
                    Thread.Sleep(10);
                }
            }
            catch (Exception) when (!port.IsOpen)
            {
                // closed while being watched
            }
        }
    }
}
