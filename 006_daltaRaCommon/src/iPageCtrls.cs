using System.Windows.Forms;

namespace daltaRa.Common.Interfaces_C
{
    /// <summary>
    /// A page control whose click the page handles through the interface.
    /// </summary>
    public interface iPageCtrls
    {
        event iPageCtrlsClickEventHandler ButCLick;
    }

    public delegate void iPageCtrlsClickEventHandler(iPageCtrls sender, MouseEventArgs e);
}
