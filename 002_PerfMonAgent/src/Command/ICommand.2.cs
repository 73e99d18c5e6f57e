using System;
using System.Collections.Generic;
using PerfMonAgent.DataContract;

namespace PerfMonAgent.Command
{
    interface ICommand
    {
        /// <summary>
        /// Receives options keyed by CommandOption cast to int and returns a process exit code.
        /// </summary>
        int Invoke(Dictionary<int,Object> args);
    }

}
