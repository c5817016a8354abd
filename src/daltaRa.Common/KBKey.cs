using System.Windows.Forms;

namespace daltaRa.Common
{
    /// <summary>
    /// Used to store keyboard press button as command parameter.
    /// Usage of setter should be limited where the keys are pressed.
    /// </summary>
    public class KBKey
    {
        #region [private variables]
        static Keys m_pressed = Keys.Escape;
        #endregion [private variables]

        #region [properties]
        public static Keys Pressed
        {
            get { return m_pressed; }
            set { m_pressed = value; }
        }
        #endregion [properties]
    }
}
