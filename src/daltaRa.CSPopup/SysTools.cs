using daltaRa.BusinessLayer;
using daltaRa.Common;
using daltaRa.Data;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Linq.Expressions;
using System.Resources;
using System.Windows.Forms;

namespace daltaRa.CSPopup
{
    public static partial class SysTools
    {
    }
}
