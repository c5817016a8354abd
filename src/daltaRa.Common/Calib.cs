/*
 * Enum of calibration positions: values 1 to 10 each have a descriptive name and a PosN alias,
 * alongside None, Start and a negative Update_Buttons.
 */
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
           Start = 11,
           /// <summary>
           /// Aliases share values, so Pos1 equals Back_Left and the two compare equal.
           /// </summary>
           Pos1 = Back_Left,
           Pos2 = Front_Left,
           Pos3 = Front_Right,
           Pos4 = Back_Right,
           Pos5 = Foot_Rotation,
           Pos6 = Tool_Rack,
           Pos7 = Tool_Check_Back,
           Pos8 = Tool_Check_Front,
           Pos9 = Bumper,
           Pos10 = Cal_Post
    }
    }
}
