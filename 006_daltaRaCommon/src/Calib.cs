using System.Windows.Forms;
using Newtonsoft.Json;

namespace daltaRa.Common
{
    public class Calib
    {
       public enum CalibPos
       { None = 0, Back_Left = 1, Front_Left = 2, Front_Right = 3,
           Back_Right = 4, Foot_Rotation = 5, Tool_Rack = 6, Tool_Check_Back = 7,
           Tool_Check_Front =8, Bumper = 9, Cal_Post = 10, Update_Buttons = -1,
           // Names the callers use
           Pos1,
           Pos10,
           Pos2,
           Pos3,
           Pos4,
           Pos5,
           Pos6,
           Pos7,
           Pos8,
           Pos9,
           Start
    }
    }
}
