using System.Net;
using System.Diagnostics;

namespace daltaRa.Connectivity
{
    public class Web
    {

        /// <summary>
        /// Determines if this computer has Internet connectivity.
        /// </summary>
        /// <returns>True if connectivity is available.</returns>
        public static bool CheckForInternetConnection() {


            try {
                // Success means only that the page could be opened for reading; any failure,
                // including DNS or proxy errors, reports no connectivity.
                using (var client = new WebClient())
                using (client.OpenRead("http://www.google.com")){
                    return true;
                }
            } catch {
                return false;
            }
        }

        /// <summary>
        /// Opens a web page, such as www.yahoo.com.  The URL must include the www. part
        /// to work properly.  Returns true if successful.
        /// </summary>
        /// <param name="Url">The URL.</param>
        /// <returns>True if the web page was opened.</returns>
        public static bool OpenWebPage(string Url)
        {
            bool success = true;
            try
            {
                // The string is passed straight to the shell, so a value that is not a registered
                // URL or file fails or launches something else.
                Process.Start(Url);
            }
            catch
            {
  
                success = false;
            }
            return success;
        }
    }
}
