using System;
using System.Linq.Expressions;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace daltaRa.CSPopup
{
    #region Interfaces
    /// <summary>
    /// Holds interfaces shared by the pop-up forms.
    /// </summary>
    public static class Interfaces_CS
    {
        public interface iFormDisplay_New
        {
            // 12/08/2018
            // Notes : the reason I create this interfaces for PageMenu_Click is
            // First : The panel events which involks the PageMenu_Click are pnl nav and btnCover, 
            // after I created frmDisplay_New for all pages and replacing the old VB.Forms
            // the sender event for this framework,I directly use the Handle event
            // but the pnl navigator is different from btnCover for object type pnl_simplepannel 
            // and but_simplebutton, So here we need implement these interfaces
            // Second: you can see frmLOGIN implement the interface here we don't type 
            // "Implements" just copy the two line code from pnlTools.cs for PageMenu_Click & Cover_Click
            // We just create the PageMenu_Click_New function inside this class just like Page Assist Class
            void PageMenu_Click_New(but_SimpleButton sender, EventArgs e);

            /// <summary>
            /// Back handler that takes an indented round button as the sender.
            /// </summary>
            void Back_Click(but_IndentedRound sender, EventArgs e);
        }
        /// <summary>
        /// Text and auxiliary text exchanged with a keyboard entry.
        /// </summary>
        public interface iKBText
        {
            string Text { get; set; }
            string AuxText { get; set; }
        }
    }
    #endregion
}
