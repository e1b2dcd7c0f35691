// Example of the MMCore library: schedules a program to run at a local date and time.
// Usage: mono MMCore.Example.exe PROGRAM "yyyy-MM-dd HH:mm:ss"
using System;
using System.Globalization;

class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 2)
        {
            Console.Error.WriteLine("usage: MMCore.Example PROGRAM \"yyyy-MM-dd HH:mm:ss\"");
            return 2;
        }
        DateTime at = DateTime.Parse(args[1], CultureInfo.InvariantCulture);
        MMCore.MMCore.SYSTEMTIME st = MMCore.MMCore.SYSTEMTIME.FromDateTime(at);
        Console.WriteLine("SYSTEMTIME bytes: " + BitConverter.ToString(st));
        Console.WriteLine("file time: " + (long)st);
        MMCore.MMCore.RunAppAtTime(args[0], at);
        Console.WriteLine("scheduled " + args[0] + " at " + at.ToString("yyyy-MM-dd HH:mm:ss"));
        return 0;
    }
}
