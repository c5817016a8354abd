/*
 * Reads tube barcodes before a run as a hidden workflow task that uses a barcode rack holder tool.
 * Execute hands this task to ReadBarcode_BaseProcedure, which scans and reads the tubes of its
 * OutputDeckGroup, then flags that deck group as having recorded barcodes.
 */
using System.Collections.Generic;

using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Database;
using daltaRa.Tasks.Common;
using daltaRa.Sampler;

namespace daltaRa.Tasks.BCReader
{
    [wfTask()]
    public class ReadPreRunBarcodes : wfTaskBase
    {
        public ReadPreRunBarcodes()
        {
            base.TaskID = "HID002";
            base.IsVisible = false;
            base.BaseName = "Read PreRun Barcodes";

            base.ToolType_Options = new System.Collections.Generic.List<daltaRa.Common.ToolData.EnumToolType>()
            { daltaRa.Common.ToolData.EnumToolType.RackHolder_BC };
        }

        protected override void Dispose(bool disposing)
        {
           
            base.Dispose(disposing);
        }

        public override void  LoadVariables()
        {
 	        try
            {
                this.CheckTool();

                if (CommandBase.TaskTool == null) // during validation, it will be null, but the tool versions are checked later
                    return;

                this.LoadToolVariables();
            }
            catch (DbException dbEx)
            {
                // Database and workflow errors are reported through Error instead of propagating,
                // but any other exception still escapes.
                this.Error(dbEx.Message);
            }
            catch (wfException wfEx)
            {
                this.Error(wfEx.Message);
            }
        }

        public override TaskCompletion Execute()
        {
            try
            {
                ReadBarcode_BaseProcedure rbProcedure = new ReadBarcode_BaseProcedure();
                // The procedure works on this task's OutputDeckGroup and TaskType, and its
                // failures arrive wrapped with the task name and are not caught here.
                TaskCompletion completion = rbProcedure.Execute_RBProcedure(this);
                
                // This is also set when the procedure returned early without reading, as in Dryrun
                // or Fastprocessing mode.
                base.OutputDeckGroup.BarCodesRecorded = true;
                
                return completion;
            }
            finally
            {
                if(this.ProcessMode == EnumProcessMode.Processing)
                    daltaRaSampler.Instance.BarcodeEnable(false);

                Exit();
            }
        }
      
    }
}
