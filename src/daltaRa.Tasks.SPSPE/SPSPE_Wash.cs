/*
 * Defines the wash step of an spSPE run as a workflow task. It loads variables the same way as the
 * equilibrate step, but has its own identity, labels and dispense choices. LoadVariables fills
 * DispenseOptions before the tool check, so a VERSETTE2 tool always gets the dispense and drain
 * pickers. Other tools get the general, wash and rinse, piercer wash, prime, advanced and
 * pre-dispense variable sets.
 */
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Commands;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.SPSPE;
using daltaRa.Tasks.LH;
using static daltaRa.Common.ToolData;

namespace daltaRa.Tasks.SPE_Base
{
    [wfTask()]
    public class SPSPE_Wash : SPSPE_CEW
    {
        public SPSPE_Wash() : base()
        {
            BitmapName = "";
            TaskID = "TKD308";
            BaseName = "spSPE Wash";
            SortOrder = gTaskSortOrder.SPSPE_WASH;
            TaskProcedure = "Wash SPE Cartridge";

            IsVisible = true;
            AuxGroupID = "Wash Source";
            OutputGroupDesc = "Wash dispense group";
            TaskQtyValidation = "O=HI";
        }

        public override void LoadVariables()
        {
            try
            {
                SPEStep = "Wash";
                // Four choices are offered, without the RECYCLE TO SOURCE option that the load
                // step has.
                DispenseOptions = "TO WASH STATION|TO WASTE TUBE|TO COLLECT TUBES|IN RACK";
                CheckTool();
                if (TaskTool == null) return;

                TaskSubToolClass = null;

                LoadToolVariables();

                if (TaskTool.ToolClass.ToolType == EnumToolType.VERSETTE2)
                {
                    Variables.Add(new wfTaskVariable(EnumVarName.DILUENT_VOLUME, EnumDataType.SINGLE, "Diluent Volume", 1, TaskTool.ToolClass.MaxVolume, 0, "µL", new decimal(0.0), true));

                    if (DispenseOptions != string.Empty)
                    {
                        Variables.Add(new wfTaskVariable(EnumVarName.DISPENSE_OPTIONS, EnumDataType.STRING, "Dispense options", DispenseOptions, "IN RACK", "", new decimal(3.2), false));
                        Variables.Add(new wfTaskVariable(EnumVarName.DRAIN_OPTIONS, EnumDataType.STRING, "Drain Rack Using", DrainRackOptions, "TRAY PUMP", "", new decimal(3.2), false));
                    }
                    XT_Dispenser_BaseProcedure.LoadTaskVariables(this, TaskTool);
                }
                else
                {
                    LoadTaskGeneralVariables(true);

                    SPSPE_Common.LoadTaskWashAndRinseVariables(this);
                    SPSPE_Common.LoadTaskPiercerWashVariables(this);
                    SPSPE_Common.LoadTaskPrimeVariables(this);

                    LoadTaskAdvancedVariables(new decimal(6.0));

                    // The pre-dispense variables are loaded for the wash step, unlike the
                    // equilibrate step.
                    LoadTaskPreDispenseVariables(new decimal(6.0), "TO WASH STATION|TO SOURCE TUBE|IN RACK");

                    m_sourceVerbPast = "Washed";
                }
            }
            catch (DbException ex)
            {
                // Only database and workflow exceptions are caught and reported; any other
                // exception leaves the method.
                Error(ex.Message);
            }
            catch (wfException ex)
            {
                Error(ex.Message);
            }
        }
    }
}
