using System;
using daltaRa.Common;

namespace daltaRa.Sampler
{
    /// <summary>
    /// A reply from the sampler: STX ',' letter ',' completion code [',' field]... ETX, e.g.
    /// STX,S,0,1-60 ETX. Message is the text after the completion code (without a closing comma),
    /// Values its comma-separated fields, so Values[0] is the first field after the code. Status
    /// replies (U, and the frame that ends a wait for done) carry one character per item: state
    /// at index 6, moving axes at 8, failure fault at 10, sensors at 12 and a spare byte at 14 of
    /// Buffer, the whole reply as received.
    /// </summary>
    public class SamplerResponse
    {
        public const int K_SOM = 2;
        public const int K_EOM = 3;

        private char[] m_buffer;

        public SamplerResponse(string message)
        {
            Parse(message);
        }

        public char[] Buffer
        {
            get { return m_buffer; }
        }

        public CompletionCode CompletionCode { get; set; }

        public string Message { get; set; }

        /// <summary>
        /// The fields of Message, or null when it is empty.
        /// </summary>
        public string[] Values
        {
            get { return string.IsNullOrEmpty(Message) ? null : Message.Split(','); }
        }

        /// <summary>
        /// Nothing received is INSTRUMENT_COM_ERROR; a reply that does not start with STX or end
        /// with ETX is SOM_ERROR or EOM_ERROR; a completion code that is not a digit 0 to 8 is
        /// UNDEFINED.
        /// </summary>
        private void Parse(string message)
        {
            Message = string.Empty;
            m_buffer = (message ?? string.Empty).ToCharArray();
            int l = m_buffer.Length;

            if (l == 0)
            {
                CompletionCode = CompletionCode.INSTRUMENT_COM_ERROR;
                return;
            }
            if (m_buffer[0] != K_SOM)
            {
                CompletionCode = CompletionCode.SOM_ERROR;
                return;
            }
            if (m_buffer[l - 1] != K_EOM)
            {
                CompletionCode = CompletionCode.EOM_ERROR;
                return;
            }

            CompletionCode = (l > 4 && m_buffer[4] >= '0' && m_buffer[4] <= '8') ? (CompletionCode)(m_buffer[4] - '0') : CompletionCode.UNDEFINED;

            if (l > 6)
            {
                string text = new string(m_buffer, 6, l - 7);
                Message = text.EndsWith(",") ? text.Substring(0, text.Length - 1) : text;
            }
        }

        /// <summary>
        /// A reply too short for a state reads as UNINITIALISED.
        /// </summary>
        public EnumStateMachine GetMachineState()
        {
            try
            {
                return (EnumStateMachine)(m_buffer[6] - '0');
            }
            catch
            {
                return EnumStateMachine.UNINITIALISED;
            }
        }

        public EnumFailureFault GetFailureFault()
        {
            return (EnumFailureFault)(m_buffer[10] - '0');
        }

        /// <summary>
        /// Motor bits: 1 X, 2 Y, 4 Z, 8 F, 16 G, 32 R, 64 P.
        /// </summary>
        public byte GetMotorStatus()
        {
            return (byte)(m_buffer[8] - '0');
        }

        public string MotorStatusByte()
        {
            return m_buffer[8].ToString();
        }

        /// <summary>
        /// Sensor bits: 1 IR sensor, 2 bumper, 4 vial detected, 8 mains power, 16 tool (HED) sensor.
        /// </summary>
        public byte GetIOByte_1()
        {
            return (byte)(m_buffer[12] - '0');
        }

        public bool GetBumperStatus()
        {
            return (GetIOByte_1() & 2) == 2;
        }

        public string GetIOStr_1()
        {
            return m_buffer[12].ToString();
        }

        public string GetIOStr_2()
        {
            return m_buffer[14].ToString();
        }
    }

    public class SamplerResponseEventArgs : EventArgs
    {
        public SamplerResponseEventArgs(string command, SamplerResponse response)
        {
            Command = command;
            Response = response;
        }

        public string Command { get; private set; }

        public SamplerResponse Response { get; private set; }
    }

    /// <summary>
    /// A fault reported by the sampler.
    /// </summary>
    public class SamplerException : Exception
    {
        public SamplerException(string message) : base(message)
        {
        }
    }
}
