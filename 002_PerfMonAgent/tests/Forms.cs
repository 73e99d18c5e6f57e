using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace PerfMonAgent.Tests
{
    /// <summary>
    /// Runs a job on its own STA thread, as the agent's main thread is, and finds the windows it
    /// opens so that a test can act on them as a user or the page's script would.
    /// </summary>
    static class Forms
    {
        public static Thread RunSta(Action job)
        {
            var thread = new Thread(() => job());
            thread.SetApartmentState(ApartmentState.STA);
            thread.IsBackground = true;
            thread.Start();
            return thread;
        }

        public static T WaitFor<T>(Func<Form, bool> match) where T : class
        {
            for (int i = 0; i < 300; i++)
            {
                var form = Application.OpenForms.Cast<Form>().ToArray()
                    .FirstOrDefault(f => f.IsHandleCreated && match(f));
                if (form != null)
                    return (T)(object)form;
                Thread.Sleep(100);
            }
            throw new TimeoutException("no such window opened");
        }

        public static void Close(Form form)
        {
            form.Invoke((Action)form.Close);
        }
    }
}
