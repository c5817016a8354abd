/*
 * Defines the SPEmx cartridge conditioning task. All execution behaviour comes from SPEmx_CEW;
 * this class sets the task's identity, group labels and variable list. LoadVariables builds the
 * values that SPEmx_CEW later reads, among them the bidirectional switch (default OFF) and the
 * DispenseOptions string whose entries AdjustVariables compares against.
 */
using daltaRa.Common;
using daltaRa.Commands;
using static daltaRa.Data.SysData;
using daltaRa.Database;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.SPEed.Common;
using daltaRa.Data;

namespace daltaRa.Tasks.SPE_Base
{
    [daltaRa.Tasks.Common.wfTask]
     public class SPEmx_Condition : SPEmx_CEW
    {
        public SPEmx_Condition()
        {
            BitmapName = "SPEmx Condition.bmp";
            TaskID = "TKD401";
            BaseName = "SPEmx Condition";
            SortOrder = gTaskSortOrder.SPE_MX_CONDITION;
            TaskProcedure = @"Condition SPE Cartridge";

            IsVisible = false;

            AuxGroupID = "Conditioner Source";

            OutputGroupDesc = "Condition dispense group";

        }

        /// <summary>
        /// If CheckTool leaves no task tool, the method returns before adding any variables. That
        /// empty list is what lets AdjustVariables exit early. Only database and workflow
        /// exceptions are reported here; any other exception propagates.
        /// </summary>
        public override void LoadVariables()
        {

            try
            {

                SPEStep = "Conditioning";
                DispenseOptions = "TO WASH STATION" + "|" + "TO WASTE TUBE" + "|" + "IN RACK";

                CheckTool();

                if (CommandBase.TaskTool == null)
                    return;

                // Preselects this subtool class while loading; SetUpTaskSpecificVars resets
                // CommandBase.TaskSubToolClass to null before the run.
                CommandBase.TaskSubToolClass = SysData.UofW.SubToolClasses.GetSingle("0801");

                LoadToolVariables();
                Variables.Add(new wfTaskVariable(EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow, EnumDataType.BOOL, "SPEmx Bidirectional", "ON" + "|" + "OFF", "OFF", "", 3.2M));

                base.DisplayVariableValue2 = AppGlobals.MICRO_SPE_FLOW_MODE_UNIDIRECTIONAL;


                LoadTaskGeneralVariables(true);
                SPEmx_Common.LoadTaskWashAndRinseVariables(this);
                SPEmx_Common.LoadTaskPiercerWashVariables(this);
                SPEmx_Common.LoadTaskPrimeVariables(this);
                LoadTaskAdvancedVariables(6.0M);

                m_sourceVerbPast = "Conditioned";

            }
            catch (DbException ex)
            {
                Error(ex.Message);
            }
            catch (wfException ex)
            {
                Error(ex.Message);
            }

        }

  

    }
}
