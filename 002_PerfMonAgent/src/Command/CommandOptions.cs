/*
 * Option keys; Main casts them to int to look up parsed options.
 */
namespace PerfMonAgent.Command
{
    enum CommandOptions { kUserId = 0, kProcessId, kConfig, kPlatform, kTrace, kVernum, kFile, kDoNotSend  }
}
