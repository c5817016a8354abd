/*
 * Enums that name ordering, sorting and validation choices, a small record class, and ReturnColor,
 * which turns a colour code into a Color.
 */
using System.Resources;
using System.Drawing;
using System.Windows.Forms;
using daltaRa.Data;
using System.Linq.Expressions;
using daltaRa.Common;

namespace daltaRa.CSPopup
{
    #region Miscellaneous
    public static partial class SysTools
    {
        public enum ValidationSource
        {
            Task,
            Vars
        }


        public enum List_Type : int
        {
            TopDown = 0,
            BottomUp = 1,
            lefttoRight = 2,
            Righttoleft = 3
        }

        public enum VarsSortType : int
        {
            ByPriority = 0,
            ByGroup = 1
        }
        // Common Function

        public class catDisp
        {
            public int index;
            public int order;
            public bool visible;  // disabled by user 03/07/2018
            public string category;
        }

        /// <summary>
        /// The one-letter codes B, G and Y map to fixed colours. Any other text goes to
        /// Color.FromName, so full names such as Red also work.
        /// </summary>
        public static Color ReturnColor(string myColor)
        {

            if (myColor == "B")
                return Color.RoyalBlue;
            else if (myColor == "G")
                return Color.GreenYellow;
            else if (myColor == "Y")
                return Color.Gold;
            else
                return Color.FromName(myColor);

        }
        #endregion
    }
}
