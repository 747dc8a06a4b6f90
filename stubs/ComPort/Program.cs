// Stand-in for the Windows serial driver (see SerialPortPatches.cs): a launcher that runs a program
// unchanged in an AppDomain of its own, with the program's folder and .config, after patching
// System.IO.Ports.SerialPort in that domain.
// Usage: mono ComPort.exe PROGRAM.exe [args]
using System;
using System.IO;
using System.Linq;

namespace ComPort
{
    static class Program
    {
        [STAThread]
        static int Main(string[] args)
        {
            string program = Path.GetFullPath(args[0]);
            var setup = new AppDomainSetup
            {
                ApplicationBase = Path.GetDirectoryName(program),
                ConfigurationFile = program + ".config",
            };
            AppDomain domain = AppDomain.CreateDomain(Path.GetFileName(program), null, setup);
            domain.CreateInstanceFrom(typeof(DomainInstaller).Assembly.Location, typeof(DomainInstaller).FullName);
            return domain.ExecuteAssembly(program, args.Skip(1).ToArray());
        }
    }

    /// <summary>Made by the launcher inside the program's domain, so that the patches go there.</summary>
    public sealed class DomainInstaller
    {
        public DomainInstaller()
        {
            SerialPortPatches.Install();
        }
    }
}
