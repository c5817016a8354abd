using System.Windows.Forms;

namespace daltaRa.Common
{
    /// <summary>
    /// The reply of the last dialog. These shared fields are a single slot for all dialogs: a new
    /// dialog overwrites the last message and reply.
    /// </summary>
    public static class Msg
    {
        public static string dialogMessage = string.Empty;
        public static DialogResult dialogReply;

        /// <summary>
        /// The reply as its enum name, for example "OK".
        /// </summary>
        public static string GetStringReply()
        {
            return dialogReply.ToString();
        }
    }
}
