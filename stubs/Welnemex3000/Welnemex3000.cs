// Stand-in for the main app, Welnemex 3000.exe, as the patcher installs and starts it: it carries
// the version the patch brings (20.19) and, when started, appends its command line to
// "Welnemex 3000.log" beside itself.
using System;
using System.IO;
using System.Reflection;

[assembly: AssemblyFileVersion("20.19.1652.0")]

class Welnemex3000
{
    static void Main(string[] args)
    {
        string log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Welnemex 3000.log");
        File.AppendAllText(log, string.Format("{0:s} started with: {1}{2}", DateTime.Now, string.Join(" ", args), Environment.NewLine));
    }
}
