using System;

namespace daltaRa.Common
{
    public static class ExceptionHandler
    {
        public static bool IsSamplerException(string msg)
        {
            return msg.Trim().ToUpper().StartsWith("[SAMPLER:]");
        }

        public static bool IsAbortedException(string msg)
        {
            return msg.Trim().ToUpper().StartsWith("[ABORTED:]");
        }

        public static bool IsBumperException(string msg)
        {
            return msg.Trim().ToUpper().StartsWith("[BUMPER:]");
        }

        public static bool IsCommandException(string msg)
        {
            return msg.Trim().ToUpper().StartsWith("[COMMAND:]");
        }

        public static bool IsOperatorException(string msg)
        {
            return msg.Trim().ToUpper().StartsWith("[OPERATOR:]");
        }

        public static bool IsFunctionException(string msg)
        {
            return msg.Trim().ToUpper().StartsWith("[FUNCTION:]");
        }

        /// <summary>
        /// Switch exception type of a message. 
        /// </summary>
        /// <param name="msg">System Exception Message</param>
        /// <param name="to">daltaRaErrorMessages type message</param>
        public static string ConvertExceptionType(string msg, string to)
        {
            int angleBracketIdxBegin = msg.IndexOf("[");
            int angleBracketIdxEnd = msg.IndexOf(":]");

            if (angleBracketIdxBegin > -1 && angleBracketIdxEnd > -1)
            {
                to = to.Replace("[", "");
                to = to.Replace(":]", "");
                to = string.Format("[{0}:]", to);

                return msg.Replace(msg.Substring(angleBracketIdxBegin, angleBracketIdxEnd - angleBracketIdxBegin + 2), to);
            }
            else
            {
                return msg;
            }
        }

        /// <summary>
        /// Type exception of a message - when the passed in message does not have exception type.
        /// </summary>
        /// <param name="msg">Non Exception type message</param>
        /// <param name="to">daltaRaErrorMessages type message</param>
        /// <param name="forceType">Enfornce exception type - When there is already exception type.</param>
        public static string Type_Exception(string msg, string to, bool forceType = false)
        {
            int angleBracketIdxBegin = msg.IndexOf("[");
            int angleBracketIdxEnd = msg.IndexOf(":]");

            if (angleBracketIdxBegin == -1 &&
                angleBracketIdxEnd == -1)
            {
                to = to.Replace("[", "");
                to = to.Replace(":]", "");
                return string.Format("[{0}:]{1}", to, msg);
            }
            else
            {
                if (forceType)
                {
                    return ConvertExceptionType(msg, to);
                }
                else
                {
                    return msg;
                }
            }
        }

        /// <summary>
        /// Extra message concat to original message
        /// </summary>
        /// <param name="msg">Original message</param>
        /// <param name="addMsg">Extra message</param>
        public static string AddException(string msg, string addMsg)
        {
            if (addMsg == string.Empty)
            {
                return msg;
            }
            return string.Format("{0}{1}{2}", msg, Environment.NewLine, addMsg);
        }
    }
}
