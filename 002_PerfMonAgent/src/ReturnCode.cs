/*
 * Process exit codes returned by Main; kOk is 0 and the rest count up from 1.
 */
namespace PerfMonAgent
{
    enum ReturnCode
    {
        kOk = 0,
        kError,
        kNoConfig,
        kNoEventManifest,
        kXperfNotStarted,
        kErrorStartingMonitor,
        kProxyAuthenticationRequired,
        kInvalidArg,
        kInvalidFileName
    }
}
