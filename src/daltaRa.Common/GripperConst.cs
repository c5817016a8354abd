/*
 * Holds fixed gripper settings as compile-time constants: positions, a skim height, open limits, a
 * plunger speed, four spin speeds, a load value and a conversion factor. Because they are const,
 * any assembly that uses them compiles the values in and must be rebuilt when one changes.
 */
using System.Windows.Forms;

namespace daltaRa.Common
{
    public class GripperConst
    {
        public const float K_GRIPPER_CAP_PURCHASE = 10.0f;
        public const float K_GRIPPER_SKIM_HEIGHT = 5.0f;
        public const float K_GRIPPER_OPENING = 67.44f;
        public const float K_GRIPPER_READY = 65.11f;

        public const float K_GRIPPER_CLOSE = 60.87f;
        public const float K_GRIPPER_CLOSE_DIAMETER = 7.93f;

        public const float K_GRIPPER_STARTSPIN = 59.22f; 
        public const float K_GRIPPER_ENDSPIN = 40.97f; 

        public const float K_GRIPPER_PARK = 70.0f;
        public const float K_BARCODE_READPOS_Z = 35.0f;
        public const float K_GRIPPER_PLUNGERSPEED = 10.0f;  
        /// <summary>
        /// The smallest opening has the same value as K_GRIPPER_CLOSE_DIAMETER, 7.93.
        /// </summary>
        public const float K_MIN_GRIPPER_OPEN = 7.93f;
        public const float K_MAX_GRIPPER_OPEN = 32.0f;
        
        /// <summary>
        /// The four spin speeds drop from index 0 to index 3: 13, 10, 7, 3.
        /// </summary>
        public const float K_SPIN_SPEED_0 = 13.0f;
        public const float K_SPIN_SPEED_1 = 10.0f;
        public const float K_SPIN_SPEED_2 = 7.0f;
        public const float K_SPIN_SPEED_3 = 3.0f;
        
        public const int K_GRIPPER_LOAD_POT = 30;
        public const float K_OD_TO_MM_CONVERT = 0.18446198f;

    }
}
