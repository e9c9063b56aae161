/*
 * COM-visible contract for HostPS: set debug output and culture, run or stop a script, and read
 * the last error text.
 */
using System;
using System.Runtime.InteropServices;

namespace Sage.Eb.HostPS
{
    [ComVisible(true)]
    public interface IHostPS
    {
        bool DebugOn { get; set; }
        int Lcid { get; set; }
        bool StartScript(string ScriptContents, int timeout, string objname, IntPtr pobj);
        bool StopScript();
        string LastException { get; }
    }
}
