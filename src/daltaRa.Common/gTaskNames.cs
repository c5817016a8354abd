/*
 * Holds the display text for each task as a compile-time string constant, grouped as dispensing,
 * dilution, single-tip transfer, extra tool wash, tooling, filtering, three SPE step families,
 * control steps and temperature control. Nothing here keeps state or runs code. Because the
 * members are const, each value is copied into any assembly that uses it when that assembly is
 * compiled, so a changed string reaches those assemblies only after they are rebuilt. Every value
 * in the class is distinct.
 */
namespace daltaRa.Common
{
    public static class gTaskNames
    {
        #region Core Tasks

        //synchronous dispense tasks
        public const string SYRINGE_MIX = "Syringe Mix";
        public const string BATCH_MANY_TO_MANY = "Batch Many To Many";
        public const string ADD_INTERNAL_STANDARD = "Add Internal Standard";
        public const string ADD_SURROGATE = "Add Surrogate";
        public const string ADD_DILUENT = "Add Diluent";
        public const string SERIAL_DISPENSE = "Serial Dispense";
        public const string VARIABLE_DISPENSE = "Variable Dispense";
        public const string HIGH_FLOW_DISPENSE = "High Flow Dispense";
        public const string ALIQUOT_SAMPLE = "Aliquot Sample";
        /// <summary>
        /// Starts with the full text of ADD_REAGENT, so a prefix test for "Add Reagent" matches
        /// this task as well; only a whole-string comparison tells them apart.
        /// </summary>
        public const string ADD_REAGENT_AND_REACT = "Add Reagent and React";

        //synch dilution tasks
        public const string SERIAL_DILUTION = "Serial Dilution";
        public const string MAKE_UP_TO_VOLUME = "Make Up To Volume";

        //single tip and syringe liquid transfer tasks
        public const string ADD_REAGENT = "Add Reagent";
        public const string SET_SAMPLE_VOLUME = "Set Sample Volume";

        //extratoolwash tasks
        public const string EXTRATOOLWASH = "Extra Tool Wash";
        /// <summary>
        /// The pre and post variants both begin with the EXTRATOOLWASH text followed by a suffix,
        /// so a StartsWith check on EXTRATOOLWASH matches all three.
        /// </summary>
        public const string EXTRATOOLWASH_PRE = "Extra Tool Wash - Pre Task";
        public const string EXTRATOOLWASH_POST = "Extra Tool Wash - Post Task";

        //tooling tasks
        public const string VORTEX_MIX = "Vortex Mix";
        public const string MAGNETIC_STIRRER = "Magnetic Stirrer";

        //filter tasks
        public const string ALIQUOT_FILTER = "Aliquot pre Filtering";
        public const string FILTER_PICKUP_TEST = "Filter Pickup Test";
        public const string FILTER_SAMPLES = "Filter Samples";

        //µSPEed tasks
        public const string SPEED_DRY = "µSPEed Dry";
        /// <summary>
        /// Like SPEED_DRY, every value in this group begins with the µ sign and not the letter u,
        /// so text typed with a plain u never equals it.
        /// </summary>
        public const string SPEED_CONDITION = "µSPEed Condition";
        public const string SPEED_LOAD = "µSPEed Load";
        public const string SPEED_EQUILIBRATE = "µSPEed Equilibrate";
        public const string SPEED_WASH = "µSPEed Wash";
        public const string SPEED_ELUTE = "µSPEed Elute";

        //SPEmx tasks
        public const string SPE_MX_DRY = "SPEmx Dry";
        public const string SPE_MX_CONDITION = "SPEmx Condition";
        public const string SPE_MX_LOAD = "SPEmx Load";
        public const string SPE_MX_EQUILIBRATE = "SPEmx Equilibrate";
        public const string SPE_MX_WASH = "SPEmx Wash";
        public const string SPE_MX_ELUTE = "SPEmx Elute";

        //spSPE tasks
        public const string SPSPE_CONDITION = "spSPE Condition";
        public const string SPSPE_EQUILIBRATE = "spSPE Equilibrate";
        public const string SPSPE_LOAD = "spSPE Load";
        public const string SPSPE_WASH = "spSPE Wash";
        public const string SPSPE_DRY = "spSPE Dry";
        public const string SPSPE_ELUTE = "spSPE Elute";

        //control tasks
        public const string IO_CONTROL = "IO Control";
        public const string PAUSE = "Pause";
        public const string PROMPT = "Prompt";
        public const string SEND_EMAIL = "Send Email";
        public const string READ_PRE_RUN_BARCODES = "Read PreRun Barcodes";
        public const string DECK_CALIBRATION = "Deck Calibration";

        /// <summary>
        /// These four have no group heading; SPE_DRY's text is the tail of SPSPE_DRY's, so an
        /// EndsWith test for "SPE Dry" matches both.
        /// </summary>
        public const string SPE = "SPE Luer Connect";
        public const string SPE_VACUUMLOAD = "SPE Vacuum Load";
        public const string SPE_DRY = "SPE Dry";
        public const string SPE_VACMANIFOLDFUNC = "SPE Vacuum Manifold Functions";

        public const string TEMPCONTROL = "Temperature Control";

        #endregion Core Tasks
    }
}
