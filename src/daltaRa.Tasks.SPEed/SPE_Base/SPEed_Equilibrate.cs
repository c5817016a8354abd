using daltaRa.Tasks.Common;
using daltaRa.Data;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Commands;
using daltaRa.Tasks.SPEed.Common;

namespace daltaRa.Tasks.SPE_Base
{
    /// <summary>
    /// Equilibrate step, based on SPEed_CEW. By default it is validated against a waste tube
    /// ("O=HI").
    /// </summary>
    [wfTask]
    public class SPEed_Equilibrate : SPEed_CEW
    {
        public SPEed_Equilibrate()
        {
            this.BitmapName = "µSPEed Equilibrate - Wash.bmp";
            this.TaskID = "TKD210";
            this.BaseName = "µSPEed Equilibrate";
            this.SortOrder = gTaskSortOrder.SPEED_EQUILIBRATE;
            this.TaskProcedure = "Equilibrate SPE Cartridge";
            this.IsVisible = true;
            this.AuxGroupID = "Equilibrate Source";
            this.OutputGroupDesc = "Equilibrate dispense group";
            this.TaskQtyValidation = "O=HI";
        }

        public override void LoadVariables()
        {
            try
            {
                // USED IN THE 'ON TASK DEFINITION VALIDATION' TO SET THE DESCRIPTION
                SPEStep = "Equilibration";

                // LOAD THE VARIABLES NEEDED BY THE SUBTOOL USED FOR THE DISPENSE. THIS LOADS DATA EXTRACTED FROM THE DATABASE INTO OBSERVABLE COLLECTION VARIABLES
                CheckTool();
                if (TaskTool == null) return;
                CommandBase.TaskSubToolClass = Data.SysData.UofW.SubToolClasses.GetSingle("0800");

                // LOAD THE VARIABLES NEEDED BY THE TASK
                LoadToolVariables();
                LoadTaskGeneralVariables();
                SPEed_Common.LoadTaskWashVariables(this);

                LoadTaskAdvancedVariables();

                //change dpwterminate variable if it is sequential
                if (this.isSequentialTask)
                {
                    Variables[EnumVarName.DownTermianteInTube].IsHidden = true;
                }
                m_sourceVerbPast = "Equilibrated";
                
            }
            catch (DbException e) { this.Error(e.Message); }
            catch (wfException e) { this.Error(e.Message); }
        }
    }
}
