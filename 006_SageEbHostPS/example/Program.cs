using System;
using System.Collections.Generic;
using Sage.Eb.HostPS;

// Does the caller's part of 006: runs PowerShell scripts in the host with a shared object, and
// shows a script that calls the object, one that fails, one that times out and one that exits
// with a code.
// Usage: dotnet run --project 006_SageEbHostPS/example [lcid]
public class Job
{
    public List<string> Lines { get; } = new List<string>();
    public string Name { get; set; } = "nightly";
    public void Report(string line) { Lines.Add(line); }
}

class Program
{
    static int Main(string[] args)
    {
        int lcid = args.Length > 0 ? int.Parse(args[0]) : 1036;
        int errors = 0;

        var job = new Job();
        var host = new HostPS { Lcid = lcid, SharedObject = job };
        bool ok = host.StartScript("$job.Report(\"hello from \" + $job.Name); $job.Report((Get-Culture).Name)", -1, "job", IntPtr.Zero);
        Console.WriteLine("shared object: {0}, the script reported [{1}]", ok, string.Join(", ", job.Lines));
        errors += ok && job.Lines.Count == 2 ? 0 : 1;

        host = new HostPS { Lcid = lcid };
        ok = host.StartScript("throw 'no file to send'", -1, "job", IntPtr.Zero);
        Console.WriteLine("failing script: {0}, LastException: {1}", ok, host.LastException);
        errors += !ok && host.LastException.Contains("no file to send") ? 0 : 1;

        host = new HostPS { Lcid = lcid };
        DateTime start = DateTime.Now;
        ok = host.StartScript("Start-Sleep -Seconds 30", 1000, "job", IntPtr.Zero);
        Console.WriteLine("timed-out script: {0} after {1:0.0}s, LastException: {2}", ok, (DateTime.Now - start).TotalSeconds, host.LastException);
        errors += ok && (DateTime.Now - start).TotalSeconds < 10 ? 0 : 1;

        host = new HostPS { Lcid = lcid };
        ok = host.StartScript("exit 3", 5000, "job", IntPtr.Zero);
        Console.WriteLine("exiting script: {0}, ShouldExit {1}, ExitCode {2}", ok, host.ShouldExit, host.ExitCode);
        errors += host.ShouldExit && host.ExitCode == 3 ? 0 : 1;

        Console.WriteLine(errors == 0 ? "OK" : errors + " error(s)");
        return errors == 0 ? 0 : 1;
    }
}
