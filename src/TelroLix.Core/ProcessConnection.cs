/*
 * Internal helpers that return a WMI scope already connected to a named machine, with options that
 * impersonate the caller and enable privileges.
 */
using System.Management;
using System.Windows.Forms;

namespace TelroLix.Core
{
    class ProcessConnection
    {
        public static ManagementScope ConnectionScope(string machineName, ConnectionOptions options, string path)
        {
            ManagementScope connectScope = new ManagementScope();
            // Nothing is inserted between the machine name and the path, so the path must carry
            // its own leading backslash.
            connectScope.Path = new ManagementPath(@"\\" + machineName + path);
            connectScope.Options = options;
            connectScope.Connect();
            return connectScope;
        }

        public static ConnectionOptions ProcessConnectionOptions()
        {
            ConnectionOptions options = new ConnectionOptions();
            options.Impersonation = ImpersonationLevel.Impersonate;
            options.Authentication = AuthenticationLevel.Default;
            options.EnablePrivileges = true;
            return options;
        }
    }
}
