/*
 * Sends a web request with the current user's default credentials, also given to any proxy, and
 * returns the response through an out parameter. A proxy authentication failure becomes
 * kProxyAuthenticationRequired instead of an exception; every other WebException is rethrown.
 */
using System;
using System.Linq;
using System.Runtime.Serialization.Json;
using System.Net;
using System.IO;
using PerfMonAgent.DataContract;
using System.Windows.Forms;
using Microsoft.Win32;

namespace PerfMonAgent.Utility
{
    class WebMinion
    {

        ///
        /// Get a response back from a web server
        /// 
        public ReturnCode GetResponse(Uri uri, out WebResponse response)
        {
            // Response stays null unless kOk is returned; on kOk the caller owns and must close
            // it.
            response = null;

            WebRequest request = WebRequest.Create(uri);
            request.UseDefaultCredentials = true;
            if (request.Proxy != null)
            {
                request.Proxy.Credentials = CredentialCache.DefaultCredentials;
            }
            try
            {
                response = request.GetResponse();
            }
            catch (WebException e)
            {
                // Only protocol errors carry an HTTP response; other failures, such as timeouts,
                // are rethrown.
                if (e.Status == WebExceptionStatus.ProtocolError)
                {
                    var errorResponse = (HttpWebResponse)e.Response;
                    if (errorResponse != null)
                    {
                        if (errorResponse.StatusCode == HttpStatusCode.ProxyAuthenticationRequired)
                        {
                            // Closed here because the caller receives no response to dispose.
                            errorResponse.Close();
                            return ReturnCode.kProxyAuthenticationRequired;
                        }
                    }
                }
                throw e;
            }
            return ReturnCode.kOk;
        }
    }
}
