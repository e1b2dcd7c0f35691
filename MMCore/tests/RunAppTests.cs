/*
 * Checks that a scheduled program starts at its set time and not before: a shell script writes the
 * Unix seconds it ran at, and the test compares that with the requested time.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace MMCore.Tests
{
    public class RunAppTests
    {
        [Fact]
        public void RunsAProgramAtTheTime()
        {
            string script = Path.GetTempFileName(), outFile = script + ".out";
            // The script writes to a .tmp file and renames it, so outFile appears only once it is
            // complete.
            File.WriteAllText(script, "#!/bin/sh\ndate +%s > " + outFile + ".tmp && mv " + outFile + ".tmp " + outFile + "\n");
            Process.Start("chmod", "+x " + script).WaitForExit();
            DateTime at = DateTime.Now.AddSeconds(2);

            MMCore.RunAppAtTime(script, at);
            Thread.Sleep(500);
            Assert.False(File.Exists(outFile));
            for (int i = 0; i < 100 && !File.Exists(outFile); i++)
                Thread.Sleep(50);
            long secondsAt = new DateTimeOffset(at).ToUnixTimeSeconds();
            Assert.InRange(long.Parse(File.ReadAllText(outFile)), secondsAt, secondsAt + 1);
        }
    }
}
