/*
 * Ends a monitoring session from a separate invocation. It sets the named event "AcPerfMonAgent"
 * plus the pid, which the waiting monitor process for that pid is blocked on. A missing or zero
 * pid returns kInvalidArg without touching any event.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using PerfMonAgent.Utility;

namespace PerfMonAgent.Command
{
    class Stop : ICommand
    {
        public virtual int Invoke(Dictionary<int, object> args)
        {
            int processId = 0;
            try
            {
                processId = (int)args[(int)CommandOptions.kProcessId];
            }
            catch (Exception e)
            {
                Logging.ReportException(e);
            }
            if (processId == 0)
            {
                Logging.TraceMessage("Stop aborted, processId is 0");
                return (int)ReturnCode.kInvalidArg;
            }
            Logging.TraceMessage("Stopping monitor process, processId is " + processId);
            string eventId = "AcPerfMonAgent" + processId;
            EventWaitHandle stopEvent = new EventWaitHandle(false,
                                                            EventResetMode.ManualReset,
                                                            eventId);
            // The event is manual-reset and named, so it stays set for a monitor that begins
            // waiting later. If no monitor exists, this call creates the event and sets it.
            stopEvent.Set();
            return (int)ReturnCode.kOk;
        }
    }
}
