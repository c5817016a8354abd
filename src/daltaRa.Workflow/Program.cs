/*
 * Records a snapshot of a running workflow's progress into one shared recovery object, so the run
 * can later be resumed where it stopped. The single method copies the workflow name and the run
 * ID, which comes from the statically imported runtime data. It also copies the active task-group
 * and task positions, each task's completion flags, and each deck group's rack, position and
 * object states. Every call replaces each section of the snapshot rather than merging into it.
 */
using daltaRa.Accessories;
using daltaRa.Commands;
using daltaRa.Common;
using static daltaRa.Common.WF_RUN_TIME;
using daltaRa.Database;
using daltaRa.PresentationLayer;
using System.Collections.Generic;

namespace daltaRa.Workflow
{
	public class WorkflowRunFailureRecovery
	{
		/// <summary>
		/// All calls share this one static instance, so it only holds the state from the most
		/// recent call, and nothing here saves it elsewhere.
		/// </summary>
		private static WorkflowRecoveryObject workflowRecoveryObject = new WorkflowRecoveryObject();
		
		public static void RecordWorkflowRunState(wfWorkflow workflowObject)
		{
			#region workflow details
			WorkflowRecoveryDetails workflowDetails = new WorkflowRecoveryDetails();
			workflowDetails.WorkflowName = workflowObject.Name;
			workflowDetails.WorkflowRunID = WorkflowRunTimeData.WorkflowRunID;
			// These two indices mark where execution was, and the per-task flags below record what
			// had already finished.
			workflowDetails.WorkflowRecoveryTaskGroupIndex = workflowObject.activeTaskgroup;
			workflowDetails.WorkflowRecoveryTaskIndex = workflowObject.activeTask;
			workflowRecoveryObject.WorkflowDetails = workflowDetails;
			#endregion
			#region task group and task details
			List<WorkflowRecoveryTaskGroup> workflowRecoveryTaskGroups = new List<WorkflowRecoveryTaskGroup>();
			foreach (var taskGrp in workflowObject.TaskGroups)
			{
				List<WorkflowRecoveryTask> workflowRecoveryTasks = new List<WorkflowRecoveryTask>();
				WorkflowRecoveryTaskGroup workflowRecoveryTaskGroup = new WorkflowRecoveryTaskGroup();
				foreach (var task in taskGrp.Tasks)
				{
					WorkflowRecoveryTask workflowRecoveryTask = new WorkflowRecoveryTask();
					workflowRecoveryTask.TaskCompleted = task.Completed;
					workflowRecoveryTask.TaskIndex = task.TaskNo;
					workflowRecoveryTask.TaskGroupIndex = task.GroupNo;
					workflowRecoveryTask.TaskObjectCompleted = task.ObjCompleted;
					workflowRecoveryTasks.Add(workflowRecoveryTask);
				}
				// Groups store no index of their own, so this list follows the order of
				// TaskGroups, and each task keeps its GroupNo.
				workflowRecoveryTaskGroup.Tasks = workflowRecoveryTasks;
				workflowRecoveryTaskGroups.Add(workflowRecoveryTaskGroup);
			}
			workflowRecoveryObject.TaskGroups = workflowRecoveryTaskGroups;
			#endregion
			#region deck group and deck object details
			List<WorkflowRecoveryDeckGroup> lstWorkflowRecoveryDeckGroup = new List<WorkflowRecoveryDeckGroup>();

			foreach (var deckGrp in workflowObject.DeckGroups)
			{
				// A null group is added as a null entry, so later groups keep the same list
				// positions as in the source.
				if (deckGrp != null)
				{
					WorkflowRecoveryDeckGroup deckWorkflow = new WorkflowRecoveryDeckGroup();
					deckWorkflow.PreviouslyUsed = deckGrp.GroupPrevUsed;
					deckWorkflow.CurrentObjectIndex = deckGrp.CurrentObjIndex;
					// CurrentRack must be non-null, otherwise this throws after the details and
					// task sections have already been replaced.
					deckWorkflow.CurrentRackIndex = deckGrp.CurrentRack.Position;
					deckWorkflow.CurrentPosIndex = deckGrp.CurrentPosIndex;
					deckWorkflow.DeckGroupIndex = deckGrp.GroupIndex;
					deckWorkflow.AllowSetNextObj = deckGrp.AllowSetNextObject;


					List<WorkflowRecoveryDeckObject> lstDeckObjects = new List<WorkflowRecoveryDeckObject>();

					foreach (var deckObject in deckGrp.DeckObjects)
					{
						// Null objects are dropped instead of being kept as nulls, so list
						// position may not match the source position; ObjectIndex keeps the real
						// index.
						if (deckObject != null)
						{
							WorkflowRecoveryDeckObject workflowDeckObj = new WorkflowRecoveryDeckObject();
							workflowDeckObj.ObjectIndex = deckObject.ObjIndex;
							workflowDeckObj.Found = deckObject.ObjFound;
							workflowDeckObj.Used = deckObject.ObjUsed;
							workflowDeckObj.Dispensed = deckObject.ObjDispensed;
							workflowDeckObj.Volume = deckObject.InTubeVolume;
							lstDeckObjects.Add(workflowDeckObj);
						}
					}
					deckWorkflow.DeckObjects = lstDeckObjects;
					lstWorkflowRecoveryDeckGroup.Add(deckWorkflow);
				}
				else
				{
					lstWorkflowRecoveryDeckGroup.Add(null);
				}
			}
			workflowRecoveryObject.DeckGroups = lstWorkflowRecoveryDeckGroup;
			#endregion
		}

	}
}
