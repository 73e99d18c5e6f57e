/*
 * Collects trace messages in memory and appends them to a file in the user's application data
 * folder. Callers set TraceEnabled, then call InitTraces to attach a listener that writes into a
 * MemoryStream; TraceMessage writes through System.Diagnostics.Trace, and FlushTraces copies the
 * buffer to CalreLiaTrace.txt. Each method does nothing while TraceEnabled is false.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace PerfMonAgent.Utility
{
    class Logging
    {
        /// <summary>
        /// Set before InitTraces; FlushTraces reads the stream that InitTraces creates.
        /// </summary>
        public static bool TraceEnabled {get; set;}

        private static TextWriterTraceListener _traceListener;
        private static TextWriter _traceWriter;
        private static MemoryStream _traceStream;

        public static void InitTraces()
        {
            if (TraceEnabled)
            {
                _traceStream = new MemoryStream();
                _traceWriter = new StreamWriter(_traceStream);
                _traceListener = new TextWriterTraceListener(_traceWriter);
                Trace.Listeners.Add(_traceListener);
            }
        }
        public static void FlushTraces()
        {
            if (TraceEnabled)
            {
                var appDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                using (var fileStream = new StreamWriter(Path.Combine(appDataFolder, "CalreLiaTrace.txt"),true))
                {
                    // Pushes text buffered in the StreamWriter into the MemoryStream before it is
                    // copied.
                    Trace.Flush();
                    var oldPosition = _traceStream.Position;
                    // Copies from the start, so each call appends the whole buffer; the old
                    // position is restored so later traces go on at the end.
                    _traceStream.Seek(0, SeekOrigin.Begin);
                    _traceStream.CopyTo(fileStream.BaseStream);
                    _traceStream.Seek(oldPosition, SeekOrigin.Begin);
                }
            }
        }

        public static void TraceMessage(String message)
        {
            if (TraceEnabled)
            {
                // Each line holds the UTC time, process id and message.
                Trace.TraceInformation("{0} : {1} : {2}\n", DateTime.UtcNow, Process.GetCurrentProcess().Id, message);
            }
        }

        public static void ReportException(Exception e)
        {
            Logging.TraceMessage(e.ToString());
        }
    }
}
