/*
 * Reads the agent's command-line flags into one action and an options dictionary keyed by
 * CommandOptions cast to int, for CommandDispatcher. Flags are matched case-insensitively, but
 * option values keep their original case. Any unknown flag or repeated mode makes Parse return
 * false with Action reset to kUsage. For example, "app /start /pid=42 /userid=Bob" yields kStart
 * with options 42 and "Bob".
 */
using System;
using System.Collections.Generic;
using PerfMonAgent.Utility;
using PerfMonAgent.DataContract;

namespace PerfMonAgent.Command
{
    class CommandLineParser
    {
        /// <summary>
        /// Options stays null until Parse runs, so callers must call Parse before reading it.
        /// </summary>
        public CommandLineParser()
        {
            Options = null;
            Action = CommandAction.kUsage;
        }

        /// <summary>
        /// Each call starts from a fresh dictionary and kUsage. An argument list with no mode flag
        /// still returns true and leaves the usage action.
        /// </summary>
        public bool Parse(string[] args)
        {
            Action = CommandAction.kUsage;
            Options = new Dictionary<int, object>();

            //skip first arg because it is the exe name
            uint i = 0;
            foreach (string a in args)
            {
                // The counter skips index 0 because the caller passes the executable name first.
                if (i++ == 0) continue;
                if (a.ToLower() == "/start")
                {
                    // A second mode flag, such as "/start /stop", is rejected because Action is no
                    // longer kUsage.
                    if (Action == CommandAction.kUsage)
                    {
                        Action = CommandAction.kStart;
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (a.ToLower() == "/stop")
                {
                    if (Action == CommandAction.kUsage)
                    {
                        Action = CommandAction.kStop;
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (a.ToLower() == "/monitor")
                {
                    if (Action == CommandAction.kUsage)
                    {
                        Action = CommandAction.kMonitor;
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (a.ToLower().StartsWith("/userid="))
                {
                    // The value is everything after the first '=', so "/userid=a=b" stores "a=b".
                    // A repeated option overwrites the earlier value.
                    Options[(int)CommandOptions.kUserId] =
                        a.Substring(a.IndexOf("=") + 1);
                }
                else if (a.ToLower().StartsWith("/pid="))
                {
                    // A non-numeric or overflowing pid, such as "/pid=abc", makes Convert.ToInt32
                    // throw. The parse then fails instead of storing a bad value.
                    try
                    {
                        Options[(int)CommandOptions.kProcessId] =
                            Convert.ToInt32(a.Substring(a.IndexOf("=") + 1));
                    }
                    catch (Exception e)
                    {
                        Logging.ReportException(e);
                        Action = CommandAction.kUsage;
                        return false;
                    }
                }
                else if (a.ToLower().StartsWith("/config="))
                {
                    Options[(int)CommandOptions.kConfig] =
                        a.Substring(a.IndexOf("=") + 1);
                }
                else if (a.ToLower().StartsWith("/platform="))
                {
                    Options[(int)CommandOptions.kPlatform] =
                        a.Substring(a.IndexOf("=") + 1);
                }
                else if (a.ToLower() == "/trace")
                {
                    Options[(int)CommandOptions.kTrace] = true;
                }
                else if (a.ToLower().StartsWith("/vernum="))
                {
                    Options[(int)CommandOptions.kVernum] =
                        a.Substring(a.IndexOf("=") + 1);
                }
                else if (a.ToLower().StartsWith("/file="))
                {
                    Options[(int)CommandOptions.kFile] =
                        a.Substring(a.IndexOf("=") + 1);
                }
                else if (a.ToLower().StartsWith("/donotsend"))
                {
                    // The match is a prefix test, so any argument beginning with "/donotsend" sets
                    // the flag.
                    Options[(int)CommandOptions.kDoNotSend] = true;
                }
                else if (a.ToLower().StartsWith("/upgrade"))
                {
                    // Unlike the other modes, this one is set whatever action came before it. A
                    // later mode flag then fails the check above.
                    Action = CommandAction.kUpgrade;
                }
                else
                {
                    // Any unrecognised argument ends the parse at once, and options already stored
                    // stay in the dictionary.
                    Action = CommandAction.kUsage;
                    return false;
                }
            }
            return true;
        }

        public Dictionary<int, object> Options { get; private set; }
        public CommandAction Action { get; private set; }
    }
}
