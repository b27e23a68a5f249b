// Stand-in for ZTUpdater1.exe, the program that Updater.StartUpdater starts to replace the installed
// ZeroTouch service (ZTSetup.msi) with the downloaded one (ZTSetup-New.msi).
// Usage: ZTUpdater1.exe OLDMSI NEWMSI. Installs nothing: appends one line per installer path it is
// given to ZTUpdater1.txt beside itself, followed by an empty line.
using System;
using System.IO;

class Program
{
    static void Main(string[] args)
    {
        var log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZTUpdater1.txt");
        File.AppendAllText(log, string.Join(Environment.NewLine, args) + Environment.NewLine + Environment.NewLine);
    }
}
