/*
 * Wraps the list of sign events gathered in one signing session; the setter replaces the whole
 * list.
 */
namespace daltaRa.ElectronicSignatures
{
    using System.Collections.Generic;

    public class Signing
    {
        private List<SignEvent> m_signEvents = new List<SignEvent>();

        public List<SignEvent> SignEvents
        {
            get { return m_signEvents; }
            set { m_signEvents = value; }
        }
    }
}
