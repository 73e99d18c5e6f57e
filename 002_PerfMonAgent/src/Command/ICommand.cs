using System.Collections.Generic;

namespace PerfMonAgent.Command
{
    interface ICommand
    {
        /// <summary>
        /// Keys are (int)CommandOptions values; an absent key means the option was not given.
        /// </summary>
        int Invoke(Dictionary<int, object> args);
    }
}
