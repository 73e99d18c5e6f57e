using System;
using System.Collections.Generic;
using PerfMonAgent.DataContract;

namespace PerfMonAgent.Command
{
    interface ICommand
    {
        /// <summary>
        /// Receives options keyed by CommandOptions cast to int and returns a process exit code.
        /// Keys are (int)CommandOptions values; an absent key means the option was not given.
        /// </summary>
        int Invoke(Dictionary<int, object> args);
    }
}
