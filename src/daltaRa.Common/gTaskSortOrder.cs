/*
 * Assigns each task type a numeric sort key and maps task display names to those keys. Keys are
 * grouped by family in blocks of hundreds, mostly in steps of ten. GetSortOrderNum reads the
 * fields at call time, so reassigning one of these public static fields changes what it returns.
 * Names with no entry get -1, which is below every defined key.
 */
namespace daltaRa.Common
{
    public static class gTaskSortOrder
    {
        /// <summary>
        /// Liquid handling keys span 10 to 150; the gaps at 120 and 140 have no task.
        /// </summary>
        public static int ADD_DILUENT = 10;
        public static int ADD_INTERNAL_STANDARD = 20;
        public static int ALIQUOT_SAMPLE = 30;
        public static int ADD_REAGENT = 40;
        public static int VARIABLE_DISPENSE = 50;
        public static int BATCH_MANY_TO_MANY = 60;
        public static int MAKE_UP_TO_VOLUME = 70;
        public static int SERIAL_DISPENSE = 80;
        public static int SERIAL_DILUTION = 90;
        public static int ADD_SURROGATE = 100;
        public static int ADD_REAGENT_AND_REACT = 110;
        public static int HIGH_FLOW_DISPENSE = 130;
        public static int SET_SAMPLE_VOLUME = 150;
        /// <summary>
        /// The base extra tool wash is 200, with pre-task and post-task variants at 210 and 220.
        /// </summary>
        public static int EXTRATOOLWASH = 200;
        public static int EXTRATOOLWASH_PRE = 210;
        public static int EXTRATOOLWASH_POST = 220;
        /// <summary>
        /// Mixing tasks occupy 300 to 320.
        /// </summary>
        public static int SYRINGE_MIX = 300;
        public static int VORTEX_MIX = 310;
        public static int MAGNETIC_STIRRER = 320;
        /// <summary>
        /// SPEed steps run from 400 to 450 in steps of ten, from condition through elute.
        /// </summary>
        public static int SPEED_CONDITION = 400;
        public static int SPEED_EQUILIBRATE = 410;
        public static int SPEED_LOAD = 420;
        public static int SPEED_WASH = 430;
        public static int SPEED_DRY = 440;
        public static int SPEED_ELUTE = 450;
        /// <summary>
        /// SPEmx steps use steps of five from 460 to 485, so all six fit after SPEed Elute at 450
        /// and before spSPE Condition at 500.
        /// </summary>
        public static int SPE_MX_CONDITION = 460;
        public static int SPE_MX_EQUILIBRATE = 465;
        public static int SPE_MX_LOAD = 470;
        public static int SPE_MX_WASH = 475;
        public static int SPE_MX_DRY = 480;
        public static int SPE_MX_ELUTE = 485;
        /// <summary>
        /// spSPE steps run from 500 to 560, and 530 has no task.
        /// </summary>
        public static int SPSPE_CONDITION = 500;
        public static int SPSPE_EQUILIBRATE = 510;
        public static int SPSPE_LOAD = 520;
        public static int SPSPE_WASH = 540;
        public static int SPSPE_DRY = 550;
        public static int SPSPE_ELUTE = 560;
        /// <summary>
        /// Vacuum manifold SPE tasks take 600 to 630.
        /// </summary>
        public static int SPE = 600;
        public static int SPE_VACUUMLOAD = 610;
        public static int SPE_DRY = 620;
        public static int SPE_VACMANIFOLDFUNC = 630;
        /// <summary>
        /// Filtering keys run from 700 to 720; "Aliquot pre Filtering" maps to 720.
        /// </summary>
        public static int FILTER_PICKUP_TEST = 700;
        public static int FILTER_SAMPLES = 710;
        public static int ALIQUOT_FILTER = 720;
        /// <summary>
        /// Run-control tasks sit at 800 to 820, followed by the 900 to 930 block.
        /// </summary>
        public static int PAUSE = 800;
        public static int PROMPT = 810;
        public static int SEND_EMAIL = 820;
        public static int DECK_CALIBRATION = 900;
        public static int IO_CONTROL = 910;
        public static int READ_PRE_RUN_BARCODES = 920;
        public static int TEMPCONTROL = 930;

        /// <summary>
        /// Matches the exact display name, including case and every character; the SPEed names must
        /// begin with the micro sign 'µ' to match. The order of cases in the switch does not affect
        /// the result.
        /// </summary>
        public static int GetSortOrderNum(string baseName)
        {
            switch (baseName)
            {
                case "Read PreRun Barcodes":
                    return READ_PRE_RUN_BARCODES;
                case "Deck Calibration":
                    return DECK_CALIBRATION;
                case "Filter Pickup Test":
                    return FILTER_PICKUP_TEST;
                case "Filter Samples":
                    return FILTER_SAMPLES;
                case "Syringe Mix":
                    return SYRINGE_MIX;
                case "Batch Many To Many":
                    return BATCH_MANY_TO_MANY;
                case "Add Internal Standard":
                    return ADD_INTERNAL_STANDARD;
                case "Add Surrogate":
                    return ADD_SURROGATE;
                case "Add Diluent":
                    return ADD_DILUENT;
                case "Serial Dispense":
                    return SERIAL_DISPENSE;
                case "Variable Dispense":
                    return VARIABLE_DISPENSE;
                case "High Flow Dispense":
                    return HIGH_FLOW_DISPENSE;
                case "Aliquot Sample":
                    return ALIQUOT_SAMPLE;
                case "Add Reagent and React":
                    return ADD_REAGENT_AND_REACT;
                case "Serial Dilution":
                    return SERIAL_DILUTION;
                case "Make Up To Volume":
                    return MAKE_UP_TO_VOLUME;
                case "Add Reagent":
                    return ADD_REAGENT;
                case "µSPEed Dry":
                    return SPEED_DRY;
                case "µSPEed Condition":
                    return SPEED_CONDITION;
                case "µSPEed Load":
                    return SPEED_LOAD;
                case "µSPEed Equilibrate":
                    return SPEED_EQUILIBRATE;
                case "µSPEed Wash":
                    return SPEED_WASH;
                case "µSPEed Elute":
                    return SPEED_ELUTE;
                case "Vortex Mix":
                    return VORTEX_MIX;
                case "Magnetic Stirrer":
                    return MAGNETIC_STIRRER;
                case "Aliquot pre Filtering":
                    return ALIQUOT_FILTER;
                case "Extra Tool Wash":
                    return EXTRATOOLWASH;
                case "Extra Tool Wash - Pre Task":
                    return EXTRATOOLWASH_PRE;
                case "Extra Tool Wash - Post Task":
                    return EXTRATOOLWASH_POST;
                case "IO Control":
                    return IO_CONTROL;
                case "Pause":
                    return PAUSE;
                case "Prompt":
                    return PROMPT;
                case "Send Email":
                    return SEND_EMAIL;
                // "SPE Luer Connect" maps to the plain SPE key, 600.
                case "SPE Luer Connect":
                    return SPE;
                case "SPE Vacuum Load":
                    return SPE_VACUUMLOAD;
                case "SPE Dry":
                    return SPE_DRY;
                case "SPE Vacuum Manifold Functions":
                    return SPE_VACMANIFOLDFUNC;
                case "spSPE Condition":
                    return SPSPE_CONDITION;
                case "spSPE Equilibrate":
                    return SPSPE_EQUILIBRATE;
                case "spSPE Load":
                    return SPSPE_LOAD;
                case "spSPE Wash":
                    return SPSPE_WASH;
                case "spSPE Dry":
                    return SPSPE_DRY;
                case "spSPE Elute":
                    return SPSPE_ELUTE;
                case "Temperature Control":
                    return TEMPCONTROL;
                case "SPEmx Condition":
                    return SPE_MX_CONDITION;
                case "SPEmx Equilibrate":
                    return SPE_MX_EQUILIBRATE;
                case "SPEmx Load":
                    return SPE_MX_LOAD;
                case "SPEmx Wash":
                    return SPE_MX_WASH;
                case "SPEmx Dry":
                    return SPE_MX_DRY;
                case "SPEmx Elute":
                    return SPE_MX_ELUTE;
                // -1 sorts ahead of every defined key in ascending numeric order.
                default:
                    return -1;
            }
        }
    }
}
