using System;

using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;

namespace daltaRa.Tasks.BCReader
{
    /// <summary>
    /// This class provides the massage parts to perform a BC protocol.
    /// </summary>
    public class ReadBarcode_BaseProcedure : wfTaskBase
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public ReadBarcode_BaseProcedure() { }

        /// <summary>
        /// Perform the RB command without any message part (or initialization)
        /// - InputDeckGroup: Racks with tube to read barcode are elements of the InputDeckGroup
        /// - OutputDeckGroup: same racks are contained in the OutputDeckGroup
        /// </summary>
        public TaskCompletion Execute_RBProcedure(wfTaskBase task)
        { 
            // Every exit path returns Complete, including the dry-run, no-tool and no-output-group
            // skips, so callers cannot tell a skipped read from a finished one.
            TaskCompletion skipped = TaskCompletion.Complete;
            // Dry runs and fast processing return before the try block, so neither the barcode
            // disable nor Exit in the finally block runs for them.
            if ((ProcessMode == EnumProcessMode.Dryrun) || (ProcessMode == EnumProcessMode.Fastprocessing))
            {                
                return skipped;
            }

            // This try-block is ended in the patent new finally block below
            try
            {                
                //perform base class default Execute
                base.Execute();

                // A null active tool ends the procedure as complete without reading, but still
                // passes through the finally block.
                if (CommandBase.ActiveTool == null) // this is only possible in DryRun/Fastprocessing, independent of building a COM interface
                {                    
                    return skipped; // nothing to do more
                }

                if (task.OutputDeckGroup == null)
                {                    
                    return skipped;
                }

                // Determine the final tube heights, including adjusting for false zro height and tube caps  
                TubeCommands.Instance.SetTubeTop(task.OutputDeckGroup, false);

                // Scan for tubes if at top task level
                // For inner blocks we just use the one placed in the rack(s) by last TM Placement
                if (task.TaskType == EnumTaskType.Sample)
                {
                    // This scenario always use a new tip from rackFootWorkspace
                    // Hence just some chosen number of tips is needed, not a full rack. => parameterize #racks, and of course tips per rack
                    // With IB, the racks are even configured.
                    int n = TubeCommands.Instance.ScanRacksForNextTubes(task.OutputDeckGroup, EnumGroupType.InputGroup, 1, true);

                    // A Sample task asks the scan for one tube, so finding none aborts the read
                    // with an exception instead of completing silently.
                    if (n < 1)
                    {
                        throw new CommandException("Could not read barcodes - no Tubes detected in the input rack");
                    }
                }

                // Arrange Sampler to read from fixed position instead of with Z-scale
                else if (task.TaskType == EnumTaskType.IB) // By not just using PreRunBarcode-Task's OutputDeckGroup, ther could be multiple PRB-tasks
                {   
                    // If the mix of filled and empty positions changes, ScanRacks must be performed instead of SetObjTop2DeckGroup
                    int n = TubeCommands.Instance.ScanRacksForNextTubes(task.OutputDeckGroup, EnumGroupType.InputGroup,
                        task.OutputDeckGroup.RemainingObjToProcess(), true);

                    // An IB task scans for as many tubes as the group still has to process; zero
                    // found aborts the same way as for Sample.
                    if (n < 1)
                    {
                        throw new CommandException("Could not read barcodes - no Tubes detected in the input rack");
                    }
                }

                // reset the index, used to determine if it is the first barcode or not
                task.OutputDeckGroup.CurrentObjIndex = -1;
                // The index was just reset to -1, so this call happens before any tube is visited;
                // other task types reach it without a fresh scan and use the tubes already placed
                // in the racks.
                BarcodeCommands.Instance.RetrieveBarcode();

                // The loop ends on the first result other than Success, so a failed move stops
                // reading the remaining tubes without raising an error here.
                while (TubeCommands.Instance.GotoNextObject(task.OutputDeckGroup,  // Does also acknowledge obj in MoveMode FootMount since SCAPP-575
                    daltaRaSampler.MoveMode.Single)==CompletionCode.Success)
                {
                    base.GraphicStatus(string.Format("Reading barcode of tube {0} in rack at position {1}",
                    task.OutputDeckGroup.CurrentPosIndex + 1, task.OutputDeckGroup.CurrentRack.Position + 1));

                    // Each tube is read at the index GotoNextObject just advanced to, then parked
                    // before the next move.
                    BarcodeCommands.Instance.ReadBarcode(task.OutputDeckGroup, task.OutputDeckGroup.CurrentObjIndex);
                    TM_Gripper_Tool.Instance.ParkTube(task.OutputDeckGroup);

                }
                //SCAPP-534, close TM Gripper after reading barcodes
                TM_Gripper_Tool.Instance.CloseGripper();

                // Move from DropBarcode position to Transfer position
                ToolData.FootPositions fp = LH_Syringe.Instance.GetFootPositions(EnumFootPosition.Transfer);
                // The Z-type axes take the transfer foot positions at Z speed; the -1000 and -1
                // arguments are passed through unchanged.
                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 0, Speed.Z, fp.fPos, Speed.Z, -1, fp.gPos, Speed.Z,
                        -1,-1000,-1000,-1,-1000,-1000,-1,-1000,0,-1000,0,"All");

                ToolCommands.Instance.SafeToMove_Optional = false;

                return skipped;
            }
            catch (Exception ex)
            {
                // The task name is prefixed to the message and the original exception is kept as
                // the inner exception.
                throw(new Exception(string.Format("[TASK:] {0}|{1}", task.Name, ex.Message), ex));
            }
            finally
            {
                // Runs on success and on failure once the try block is entered, so the reader is
                // switched off even after an exception.
                daltaRaSampler.Instance.BarcodeEnable(false);
                Exit();
            }
        }
    }
}
