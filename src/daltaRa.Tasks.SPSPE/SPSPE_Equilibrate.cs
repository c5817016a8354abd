/*
 * Defines the equilibration step of an spSPE run as a workflow task. The constructor sets its
 * identity, sort position and group labels. LoadVariables builds the editable settings for the
 * chosen tool. A VERSETTE2 tool gets a diluent volume, optional dispense and drain pickers, and
 * the dispenser variables. Any other tool gets the general, wash and rinse, piercer wash, prime
 * and advanced variable sets.
 */
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Commands;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.LH;
using daltaRa.Tasks.SPSPE;
using static daltaRa.Common.ToolData;

namespace daltaRa.Tasks.SPE_Base
{
    [wfTask()]
    public class SPSPE_Equilibrate : SPSPE_CEW
    {
        public SPSPE_Equilibrate() : base()
        {
            BitmapName = "";
            TaskID = "TKD307";
            BaseName = "spSPE Equilibrate";
            SortOrder = gTaskSortOrder.SPSPE_EQUILIBRATE;
            TaskProcedure = "Equilibrate SPE Cartridge";

            IsVisible = true;
            AuxGroupID = "Equilibrate Source";
            OutputGroupDesc = "Equilibrate dispense group";
            TaskQtyValidation = "O=HI";
        }

        public override void LoadVariables()
        {
            try
            {
                SPEStep = "Equilibration";
                CheckTool();
                // When CheckTool leaves no tool, no variables are added at all.
                if (TaskTool == null) return;

                TaskSubToolClass = null;

                LoadToolVariables();

                if (TaskTool.ToolClass.ToolType == EnumToolType.VERSETTE2)
                {
                    Variables.Add(new wfTaskVariable(EnumVarName.DILUENT_VOLUME, EnumDataType.SINGLE, "Diluent Volume", 1, TaskTool.ToolClass.MaxVolume, 0, "µL", new decimal(0.0), true));

                    // The dispense and drain pickers are added only when DispenseOptions holds a
                    // choice list. This class never sets that list, so it relies on the value
                    // already in place.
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

                    // m_sourceVerbPast is set only on this branch, never for a VERSETTE2 tool.
                    m_sourceVerbPast = "Equilibrated";
                }
            }
            catch (DbException ex)
            {
                // Database and workflow errors are reported through Error rather than thrown. Any
                // other exception type still leaves the method.
                Error(ex.Message);
            }
            catch (wfException ex)
            {
                Error(ex.Message);
            }
        }
    }
}
