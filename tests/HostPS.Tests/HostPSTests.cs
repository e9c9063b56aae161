using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using Sage.Eb.HostPS;
using Xunit;

namespace HostPS.Tests
{
    public class HostPSTests
    {
        // L04: the script sees the shared object under objname, in the host's culture
        [Fact]
        public void L04_Script_calls_the_shared_object()
        {
            var seen = new List<string>();
            var host = new Sage.Eb.HostPS.HostPS { Lcid = 1031, SharedObject = seen };
            Assert.True(host.StartScript("$list.Add('ran'); $list.Add((Get-Culture).Name)", -1, "list", IntPtr.Zero), host.LastException);
            Assert.Equal(new[] { "ran", "de-DE" }, seen);
            Assert.False(host.ShouldExit);
        }

        // L04: exit hands its code to the host
        [Fact]
        public void L04_Exit_code_reaches_the_host()
        {
            var host = new Sage.Eb.HostPS.HostPS { Lcid = 1033 };
            Assert.True(host.StartScript("exit 7", 5000, "o", IntPtr.Zero), host.LastException);
            Assert.True(host.ShouldExit);
            Assert.Equal(7, host.ExitCode);
        }

        // L05: a stop from another thread ends the run; it is no failure, its reason is kept
        [Fact]
        public void L05_StopScript_stops_a_running_script()
        {
            var host = new Sage.Eb.HostPS.HostPS { Lcid = 1033 };
            var watch = Stopwatch.StartNew();
            var run = Task.Run(() => host.StartScript("Start-Sleep -Seconds 30", -1, "o", IntPtr.Zero));
            // StopScript has nothing to stop until the pipeline is started: ask again until the run ends
            while (!run.IsCompleted && watch.Elapsed.TotalSeconds < 15)
            {
                Thread.Sleep(300);
                Assert.True(host.StopScript());
            }
            Assert.True(run.GetAwaiter().GetResult());
            Assert.True(watch.Elapsed.TotalSeconds < 15);
            Assert.Contains("stopped", host.LastException);
        }

        [Fact]
        public void Timeout_stops_the_script()
        {
            var host = new Sage.Eb.HostPS.HostPS { Lcid = 1033 };
            var watch = Stopwatch.StartNew();
            Assert.True(host.StartScript("Start-Sleep -Seconds 30", 500, "o", IntPtr.Zero));
            Assert.True(watch.Elapsed.TotalSeconds < 10);
            Assert.Contains("PipelineStoppedException", host.LastException);
        }

        [Fact]
        public void Failures_return_false_with_their_reason()
        {
            var host = new Sage.Eb.HostPS.HostPS { Lcid = 1033 };
            Assert.False(host.StartScript("throw 'bad input'", -1, "o", IntPtr.Zero));
            Assert.Contains("bad input", host.LastException);

            // A non-terminating error does not fail the run but is kept as the last error
            host = new Sage.Eb.HostPS.HostPS { Lcid = 1033 };
            Assert.True(host.StartScript("Write-Error 'first'; Write-Error 'second'; 'done'", -1, "o", IntPtr.Zero));
            Assert.Contains("second", host.LastException);

            // An invalid LCID fails before the script runs
            host = new Sage.Eb.HostPS.HostPS { Lcid = -5 };
            Assert.False(host.StartScript("'x'", -1, "o", IntPtr.Zero));
            Assert.NotEqual("", host.LastException);
        }
    }
}
