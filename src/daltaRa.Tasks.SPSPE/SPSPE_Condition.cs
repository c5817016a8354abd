/*
 * Defines the spSPE conditioning task. It inherits every run-time step and adjustment from
 * SPSPE_CEW and differs only in its identity, its aux and output labels, and the variables it
 * loads.
 */
using System;

using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.LH;
using daltaRa.Tasks.SPE_Base;
using daltaRa.Tasks.SPSPE;
using VarName = daltaRa.Common.EnumVarName;

namespace daltaRa.Tasks.SPE_Base
{
    [wfTaskAttribute]
    public class SPSPE_Condition : SPSPE_CEW
    {
        public SPSPE_Condition()
            : base()
        {
			// Task Info
			BitmapName = "";
            TaskID = "TKD301";
            BaseName = "spSPE Condition";
            SortOrder = gTaskSortOrder.SPSPE_CONDITION;
            TaskProcedure = "Condition SPE Cartridge";
            IsVisible = true;
            AuxGroupID = "Conditioner Source";
            OutputGroupDesc = "Condition dispense group";
        }

        /// <summary>
        /// Loads nothing when CheckTool leaves no task tool, and the subtool class is cleared
        /// before tool variables load. An Xtender tool gets a diluent volume from 1 to the tool's
        /// maximum. If DispenseOptions is non-empty, it also gets a dispense option limited to "IN
        /// RACK" and drain-rack options. A syringe gets general, wash and rinse, piercer wash,
        /// prime and advanced variables.
        /// </summary>
        public override void LoadVariables()
        {
            try
            {
                SPEStep = "Conditioning";
                CheckTool();
                if (CommandBase.TaskTool == null) return;

                CommandBase.TaskSubToolClass = null;
                LoadToolVariables();

                if (CommandBase.TaskTool.ToolClass.ToolType == ToolData.EnumToolType.Xtender)
                {
                    Variables.Add(new wfTaskVariable(VarName.DiluterVolume, EnumDataType.IntegerNumber, "Diluent Volume", 1, CommandBase.TaskTool.ToolClass.MaxVolume, 0, "µL", 0.0M, true));

                    if (DispenseOptions != String.Empty)
                    {
                        Variables.Add(new wfTaskVariable(VarName.DispenseOptions, EnumDataType.StringList, "Dispense options", "IN RACK", "IN RACK", "", 3.2M, false));
                        Variables.Add(new wfTaskVariable(VarName.DrainRackOptions, EnumDataType.StringList, "Drain Rack Using", DrainRackOptions, "TRAY PUMP", "", 3.2M, false));
                    }
                    XT_Dispenser_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool);
                }
                else
                {
                    LoadTaskGeneralVariables(true);
                    SPSPE_Common.LoadTaskWashAndRinseVariables(this);
                    SPSPE_Common.LoadTaskPiercerWashVariables(this);
                    SPSPE_Common.LoadTaskPrimeVariables(this);
                    LoadTaskAdvancedVariables(6.0M);
                    m_sourceVerbPast = "Conditioned";
                }
            }
            catch (DbException ex)
            {
                // Only database and workflow exceptions are reported here; any other exception
                // propagates to the caller.
                Error(ex.Message);
            }
            catch (wfException ex)
            {
                Error(ex.Message);
            }
        }
    }//End Of Class
}
