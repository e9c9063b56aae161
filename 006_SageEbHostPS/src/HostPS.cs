/*
 * Runs PowerShell script text in a private runspace and exposes one shared object to the script as
 * a named variable. It then blocks until the pipeline leaves the Running state. HostPS is the
 * COM-visible entry point, and StartScript builds a MyHost around it, so the runspace takes its
 * culture from Lcid and reports exit requests back to ShouldExit and ExitCode. The wait loop
 * drains the output and error streams as their handles signal, and an optional one-shot timer
 * triggers StopScript through an event. StartScript returns only a flag, so LastException keeps
 * the most recent error text.
 */
using System;
using System.Management.Automation.Runspaces;
using System.Management.Automation.Host;
using System.Management.Automation;
using System.Threading;
using System.Runtime.InteropServices;

namespace Sage.Eb.HostPS
{
    /// <summary>
    /// Minimal host handed to the runspace; it has no user interface and passes exit requests to
    /// the owning HostPS.
    /// </summary>
    class MyHost : System.Management.Automation.Host.PSHost
    {
        HostPS m_host;
        System.Globalization.CultureInfo m_CultureInfo;
        private Guid m_myId = Guid.NewGuid();

        public MyHost(HostPS host)
        {
            this.m_host = host;
            // The culture is fixed when the host is built, so Lcid must be set before StartScript.
            // An LCID the platform does not support throws here, inside StartScript's try, which
            // turns it into a false return.
            m_CultureInfo = new System.Globalization.CultureInfo(m_host.Lcid); 
        }
        #region PSHost Members

        public override System.Globalization.CultureInfo CurrentCulture
        {
            get { return m_CultureInfo; }
        }

        public override System.Globalization.CultureInfo CurrentUICulture
        {
            get { return m_CultureInfo; }
        }

        public override Guid InstanceId
        {
            get { return this.m_myId; }
        }

        public override string Name
        {
            get { return "SBEHostImpl"; }
        }

        /// <summary>
        /// With no UI object, script results reach the caller only through the pipeline streams
        /// read in StartScript.
        /// </summary>
        public override System.Management.Automation.Host.PSHostUserInterface UI
        {
            get { return null; }
        }

        public override Version Version
        {
            get { return new Version(1, 0, 0, 0); }
        }

        public override void EnterNestedPrompt()
        {
            throw new NotImplementedException("The method or operation is not implemented.");
        }

        public override void ExitNestedPrompt()
        {
            throw new NotImplementedException("The method or operation is not implemented.");
        }

        public override void NotifyBeginApplication()
        {
            return;
        }

        public override void NotifyEndApplication()
        {
            return;
        }

        /// <summary>
        /// Stores the exit code on the owning HostPS instead of ending the process.
        /// </summary>
        public override void SetShouldExit(int exitCode)
        {
            m_host.ShouldExit = true;
            m_host.ExitCode = exitCode;
        }       
        #endregion
    }

    [ComVisible(true)]
    public class HostPS : IHostPS
    {

        private string _LastException = "";
        private bool _DebugOn = false;
        private int _Lcid;

        public bool DebugOn
        {
            get { return _DebugOn; }
            set { _DebugOn = value; }
        }

        public int Lcid
        {
            get { return _Lcid; }
            set { _Lcid = value; }
        }

        private Runspace m_runspace = null;
        private Pipeline m_pipeline = null;

        private AutoResetEvent m_autoEvent = null;

        private Timer m_Timer = null;

        /// <summary>
        /// Returns false when the pipeline ends Failed or when any exception is thrown during setup
        /// or waiting. A stopped pipeline, including one stopped by the timeout, returns true, and
        /// its reason is kept in LastException. timeout is in milliseconds, and -1 waits without
        /// limit.
        /// </summary>
        public bool StartScript(string ScriptContents, int timeout, string objname, IntPtr pIUnknowPtr)
        {
            try
            {
                MyHost psHost = new MyHost(this);
                // A non-zero pointer is wrapped as a runtime callable wrapper for the COM object;
                // otherwise the managed SharedObject is passed, which may be null.
                object m_shared = pIUnknowPtr == IntPtr.Zero ? SharedObject : System.Runtime.InteropServices.Marshal.GetObjectForIUnknown(pIUnknowPtr);

                m_runspace = RunspaceFactory.CreateRunspace(psHost);
                m_runspace.Open();
                m_runspace.SessionStateProxy.SetVariable(objname, m_shared);

                m_pipeline = m_runspace.CreatePipeline(ScriptContents);
                // Closing input tells the pipeline that no input objects will arrive, so the
                // script does not wait for any.
                m_pipeline.Input.Close();

                m_pipeline.InvokeAsync();

                WaitHandle[] handles;
                if (timeout == -1)
                {
                    handles = new WaitHandle[] { m_pipeline.Output.WaitHandle, m_pipeline.Error.WaitHandle };
                }
                else
                {
                    m_autoEvent = new AutoResetEvent(false);
                    // A period of -1 makes the timer fire once. For example, timeout 5000 signals
                    // m_autoEvent five seconds after start, and timeout 0 signals it at once. A
                    // negative timeout other than -1 makes the constructor throw, which ends in
                    // the catch.
                    m_Timer = new Timer(new TimerCallback(this.DueTimer), m_autoEvent, timeout, -1);
                    handles = new WaitHandle[] { m_pipeline.Output.WaitHandle, m_pipeline.Error.WaitHandle, m_autoEvent };
                }

                // Each pass blocks until a stream has data or the timer fires; stopping the
                // pipeline moves its state out of Running, which ends the loop.
                while (m_pipeline.PipelineStateInfo.State == PipelineState.Running)
                {
                    // The returned index is the position in handles, so the order Output, Error,
                    // event decides which case runs.
                    int index = WaitHandle.WaitAny(handles);
                    switch (index)
                    {
                        case 0:
                            {
                                // Output is always drained; it is printed only when debugging
                                // is on.
                                while (m_pipeline.Output.Count > 0)
                                {
                                    object output = m_pipeline.Output.Read();
                                    if (_DebugOn)
                                    {
                                        Console.WriteLine(output.ToString());
                                    }
                                }
                            }
                            break;
                        case 1:
                            {
                                // The color is saved before the loop so that it can be restored
                                // after the red error text.
                                ConsoleColor color = Console.ForegroundColor;
                                if (_DebugOn)
                                {
                                    Console.ForegroundColor = ConsoleColor.Red;
                                }
                                while (m_pipeline.Error.Count > 0)
                                {
                                    object value = m_pipeline.Error.Read();
                                    // Only the last error record read remains in _LastException.
                                    _LastException = value.ToString();
                                    if (_DebugOn)
                                    {
                                        Console.WriteLine(value.ToString());
                                    }
                                }
                                if (_DebugOn)
                                {
                                    Console.ForegroundColor = color;
                                }
                            }
                            break;
                        case 2:
                            StopScript();
                            break;
                    }
                }

                switch (m_pipeline.PipelineStateInfo.State)
                {
                    case PipelineState.Failed:
                        // The reason for the final state replaces any text taken from the error
                        // stream.
                        _LastException = m_pipeline.PipelineStateInfo.Reason.ToString();
                        break;
                    case PipelineState.Stopped:
                    case PipelineState.Stopping:
                        _LastException = m_pipeline.PipelineStateInfo.Reason.ToString();
                        break;
                }
                // Completed and Stopped both give true; only Failed gives false.
                return (m_pipeline.PipelineStateInfo.State == PipelineState.Failed) ? false : true;
            }
            catch (Exception e)
            {
                _LastException = e.Message;
            }
            finally
            {
                // Cleanup order: timer first, then the event, then the pipeline, then the
                // runspace it belongs to.
                if (m_Timer != null) m_Timer.Dispose();
                if (m_autoEvent != null) m_autoEvent.Dispose();
                if (m_pipeline != null) m_pipeline.Dispose();

                if (m_runspace != null)
                {
                    m_runspace.Close();
                    m_runspace.Dispose();
                }
            }
            // Reached only after the catch, because the try block returns on its own.
            return false;
        }

        /// <summary>
        /// Asks the current pipeline to stop and swallows any exception, so the result is always
        /// true.
        /// </summary>
        public bool StopScript()
        {
            try
            {
                if (m_pipeline != null) m_pipeline.Stop();
            }
            catch
            {
            }
            return true;
        }

        public string LastException
        {
            get { return _LastException; }
        }

        /// <summary>
        /// A managed object handed to the script as objname when StartScript gets no IUnknown pointer.
        /// </summary>
        public object SharedObject { get; set; }

        /// <summary>
        /// Runs on a thread-pool thread. The field is read once into a local, and
        /// ObjectDisposedException is ignored because StartScript's finally block may dispose the
        /// event while this callback is still running.
        /// </summary>
        void DueTimer(Object stateInfo)
        {
            AutoResetEvent ev = m_autoEvent;
            try
            {
                if (ev != null)
                    ev.Set();
            }
            catch (ObjectDisposedException)
            {
            }
        }

        private bool shouldExit;
        /// <summary>
        /// Set by MyHost.SetShouldExit when the script requests an exit.
        /// </summary>
        public bool ShouldExit
        {
            get { return this.shouldExit; }
            set { this.shouldExit = value; }
        }

        private int exitCode;

        public int ExitCode
        {
            get { return this.exitCode; }
            set { this.exitCode = value; }
        }
    }

}
