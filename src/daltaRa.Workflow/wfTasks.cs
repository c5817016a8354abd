/*
 * Holds a workflow's task list and moves it to and from XML, also disposing the tasks and copying
 * one task's settings onto another entry. Load finds the child "Tasks" element and, for each task
 * child, looks up a stored task record by its TaskID, builds an object from that record through
 * wfTaskFactory, stamps the caller's task type on it, lets the object read its own XML, and
 * appends it. Save writes a "Tasks" element with one "Task" element per non-null entry, and each
 * task writes its own content. Clone overwrites an entry that already exists at a given index; it
 * does not add one. Dispose disposes the entries and always leaves the list empty.
 */
using System;
using System.Collections.Generic;
using System.Xml;

using TelroLix.Helpers;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Data;
using daltaRa.Commands;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.Shake;

namespace daltaRa.Workflow
{
	/// <summary>
	/// Derives from List, so callers use Count, the indexer and Add directly, and entries may be
	/// null.
	/// </summary>
	public class wfTasks : List<wfTaskBase>, IDisposable
	{
		private wfWorkflow m_workflow;

		public wfTasks(wfWorkflow workflow)
		{
			m_workflow = workflow;
		}

		public void Dispose()
		{
			Dispose(true);

			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Any exception from an entry's Dispose, including a failed IDisposable cast, is swallowed
		/// and ends the loop at that entry; the entries after it are not disposed, but the finally
		/// block still empties the list.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (disposing)
			{
				try
				{
					for (int i = 0; i < this.Count; i++)
					{
						if ((object)this[i] != null) ((IDisposable)this[i]).Dispose();
					}
				}
				catch
				{
				}
				finally
				{
					// Clear runs in finally so no disposed or partly disposed task stays reachable
					// through this list.
					Clear();
				}
			}
		}

		/// <summary>
		/// Appends to whatever the list already holds, so calling it twice gives duplicates. If
		/// parent has no direct "Tasks" child, it returns and leaves the list unchanged.
		/// </summary>
		public void Load(XmlElement parent, wfLoadOptions options, EnumTaskType taskType)
		{
			XmlElement tasks = (XmlElement)parent.SelectSingleNode("Tasks");
			if ((object)tasks == null) return;

			// The count is read once, and the loop only reads the nodes, so the bound stays valid.
			int numNodes = tasks.ChildNodes.Count;

			for (int i = 0; i < numNodes; i++)
			{
				// Every child other than Notes must be an element node; a comment or text node
				// here fails this cast and stops the load, leaving earlier tasks already added.
				XmlElement task = (XmlElement)tasks.ChildNodes[i];
				// "Notes" children sit beside the task elements and are not tasks, so they are
				// skipped.
				if (task.Name == "Notes") continue;

				// The task's TaskID selects the stored task record, and the factory picks the
				// concrete wfTaskBase from that record.
				wfTaskBase taskObj = wfTaskFactory.Create(SysData.UofW.Tasks.GetSingle(T4XmlTextReader.GetString(task, "TaskID"), true));

				// The same taskType goes to every task in this Tasks element, and it is set before
				// the task's own Load reads its XML.
				taskObj.TaskType = taskType;
				taskObj.Load(task, options);
				Add(taskObj);
			}
		}

		/// <summary>
		/// For example, entries [A, null, B] give a Tasks element with two Task children, so a
		/// reload returns two entries and the null slot is gone. An empty list writes an empty
		/// Tasks element, which Load reads back as zero tasks.
		/// </summary>
		public void Save(TelroLix.Helpers.T4XmlTextWriter writer)
		{
			writer.WriteStartElement("Tasks");

			for (int i = 0; i < this.Count; i++)
			{
				if ((object)this[i] != null)
				{
					wfTaskBase task = this[i] as wfTaskBase;

					// The Task wrapper is written here, and the task writes its content inside it
					// through IDbXmlPersist; a task without that interface fails the cast during
					// the save.
					writer.WriteStartElement("Task");
					((IDbXmlPersist)task).Save(writer);
					writer.WriteEndElement();
				}
			}

			writer.WriteEndElement();
		}

		/// <summary>
		/// to_task_index must name an existing entry, or the List indexer throws before anything is
		/// copied. Most values come straight from from_task, except GroupNo (from groupNum),
		/// Undolist (reset), and positions and variables (built by from_task's Clone methods).
		/// </summary>
		public void Clone(wfTaskBase from_task, int to_task_index, int groupNum)
		{
			// COPY INFORMATION FROM TASK OBJECT
			this[to_task_index].DeckGroups = from_task.DeckGroups;
			// The group number comes from the caller rather than the source, so a copy can be
			// placed in a different group.
			this[to_task_index].GroupNo = groupNum;
			this[to_task_index].AccessoryID = from_task.AccessoryID;
			this[to_task_index].AuxAccessories = from_task.AuxAccessories;
			this[to_task_index].AuxGroupIndex = from_task.AuxGroupIndex;
			this[to_task_index].AuxGroupDesc = from_task.AuxGroupDesc;
			this[to_task_index].AuxGroupID = from_task.AuxGroupID;
			this[to_task_index].AuxIsType = from_task.AuxIsType;
			this[to_task_index].AuxObjectType = from_task.AuxObjectType;
			this[to_task_index].AuxRackFunction = from_task.AuxRackFunction;
			this[to_task_index].InputAccessories = from_task.InputAccessories;
			this[to_task_index].InputGroupIndex = from_task.InputGroupIndex;
			this[to_task_index].InputGroupDesc = from_task.InputGroupDesc;
			this[to_task_index].InputGroupID = from_task.InputGroupID;
			this[to_task_index].InputIsType = from_task.InputIsType;
			this[to_task_index].InputObjectType = from_task.InputObjectType;
			this[to_task_index].InputRackFunction = from_task.InputRackFunction;
			this[to_task_index].OutputAccessories = from_task.OutputAccessories;
			this[to_task_index].OutputGroupIndex = from_task.OutputGroupIndex;
			this[to_task_index].OutputGroupDesc = from_task.OutputGroupDesc;
			this[to_task_index].OutputGroupID = from_task.OutputGroupID;
			this[to_task_index].OutputIsType = from_task.OutputIsType;
			this[to_task_index].OutputObjectType = from_task.OutputObjectType;
			this[to_task_index].OutputRackFunction = from_task.OutputRackFunction;
			this[to_task_index].AspDeadVolume = from_task.AspDeadVolume;
			this[to_task_index].AspFlowrateAdjustment = from_task.AspFlowrateAdjustment;
			this[to_task_index].BaseClass = from_task.BaseClass;
			this[to_task_index].BaseName = from_task.BaseName;
			this[to_task_index].BitmapName = from_task.BitmapName;
			this[to_task_index].CommonGroup = from_task.CommonGroup;
			this[to_task_index].CommonTool = from_task.CommonTool;
			this[to_task_index].CommonToolStatus = from_task.CommonToolStatus;
			this[to_task_index].Completed = from_task.Completed;
			this[to_task_index].DispFlowrateAdjustment = from_task.DispFlowrateAdjustment;
			this[to_task_index].DisplayVariableLabel = from_task.DisplayVariableLabel;
			this[to_task_index].DisplayVariableValue = from_task.DisplayVariableValue;
			this[to_task_index].DisplayVariableValue2 = from_task.DisplayVariableValue2;
			this[to_task_index].DisplayVariableValue3 = from_task.DisplayVariableValue3;
			this[to_task_index].EditControl_Options = from_task.EditControl_Options;
			this[to_task_index].EditTaskType = from_task.EditTaskType;
			this[to_task_index].ForcedPreScanOutput = from_task.ForcedPreScanOutput;
			this[to_task_index].GroupSkipped = from_task.GroupSkipped;
			this[to_task_index].HasAuxGroup = from_task.HasAuxGroup;
			this[to_task_index].HasChanges = from_task.HasChanges;
			this[to_task_index].HasInputGroup = from_task.HasInputGroup;
			this[to_task_index].HasOutputGroup = from_task.HasOutputGroup;
			this[to_task_index].InGroupCanSkip = from_task.InGroupCanSkip;
			this[to_task_index].InheritedToolInfo = from_task.InheritedToolInfo;
			this[to_task_index].InheritTool = from_task.InheritTool;
			this[to_task_index].IsVisible = from_task.IsVisible;
			this[to_task_index].LastUsedObject = from_task.LastUsedObject;
			this[to_task_index].LastUsedSample = from_task.LastUsedSample;
			this[to_task_index].MultiVolumeMode = from_task.MultiVolumeMode;
			this[to_task_index].Name = from_task.Name;
			this[to_task_index].PrimeTime = from_task.PrimeTime;
			this[to_task_index].SecPerSample = from_task.SecPerSample;
			this[to_task_index].Signature = from_task.Signature;
			this[to_task_index].SingleSource = from_task.SingleSource;
			this[to_task_index].SortOrder = from_task.SortOrder;
			this[to_task_index].SubtoolClassID_Aspirate = from_task.SubtoolClassID_Aspirate;
			this[to_task_index].SubtoolClassID_Dispense = from_task.SubtoolClassID_Dispense;
			this[to_task_index].SameToolAsNextTask = from_task.SameToolAsNextTask;
			this[to_task_index].SecPerSample = from_task.SecPerSample;
			this[to_task_index].SubToolType = from_task.SubToolType;
			this[to_task_index].TaskEnabled = from_task.TaskEnabled;
			this[to_task_index].TaskFunction = from_task.TaskFunction;
			this[to_task_index].TaskGroupsInWf = from_task.TaskGroupsInWf;
			this[to_task_index].TaskID = from_task.TaskID;
			this[to_task_index].TaskMsg = from_task.TaskMsg;
			this[to_task_index].TasknameIndex = from_task.TasknameIndex;
			this[to_task_index].TaskNo = from_task.TaskNo;
			this[to_task_index].TaskNote = from_task.TaskNote;
			this[to_task_index].TaskProcedure = from_task.TaskProcedure;
			this[to_task_index].TaskQtyValidation = from_task.TaskQtyValidation;
			this[to_task_index].TasksInGroup = from_task.TasksInGroup;
			this[to_task_index].TaskTime = from_task.TaskTime;
			this[to_task_index].TaskType = from_task.TaskType;
			this[to_task_index].ToolCanLock = from_task.ToolCanLock;
			this[to_task_index].ToolChangeTime = from_task.ToolChangeTime;
			this[to_task_index].ToolClassID = from_task.ToolClassID;
			this[to_task_index].ToolLocked = from_task.ToolLocked;
			this[to_task_index].ToolName = from_task.ToolName;
			this[to_task_index].ToolSerialNo = from_task.ToolSerialNo;
			this[to_task_index].ToolType = from_task.ToolType;
			this[to_task_index].ToolType_Options = from_task.ToolType_Options;
			this[to_task_index].Tool_IsRegistered = from_task.Tool_IsRegistered;
			// The target starts with an empty undo list and does not inherit the source's undo
			// history.
			this[to_task_index].Undolist = new System.Collections.ArrayList();
			this[to_task_index].UsedProbeDispenserIndex = from_task.UsedProbeDispenserIndex;
			this[to_task_index].Version = from_task.Version;
			this[to_task_index].WashDeadVolume = from_task.WashDeadVolume;
			this[to_task_index].WashTime = from_task.WashTime;
			this[to_task_index].ZeroVolumeAllowed = from_task.ZeroVolumeAllowed;

			// For a Vortex Mix source this runs after the tool and task fields above are set and
			// before the addition, output and vortexMix_CurrentlySelectedRackClass values below
			// are assigned.
			if (from_task.BaseName == "Vortex Mix") this[to_task_index].Setup_VortexEditData();

			this[to_task_index].AdditionSourceDesc = from_task.AdditionSourceDesc;
			this[to_task_index].AdditionSourceID = from_task.AdditionSourceID;
			this[to_task_index].AdditionSourceIndex = from_task.AdditionSourceIndex;
			this[to_task_index].AdditionSourceType = from_task.AdditionSourceType;
			this[to_task_index].AspirateVolumes = from_task.AspirateVolumes;
			this[to_task_index].AuxValidation = from_task.AuxValidation;
			this[to_task_index].InputValidation = from_task.InputValidation;
			this[to_task_index].magStirrer_CurrentlySelectedRackClass = from_task.magStirrer_CurrentlySelectedRackClass;
			this[to_task_index].OutputTargetID = from_task.OutputTargetID;
			this[to_task_index].OutputTargetIndex = from_task.OutputTargetIndex;
			this[to_task_index].OutputTargetType = from_task.OutputTargetType;
			this[to_task_index].OutputValidation = from_task.OutputValidation;
			this[to_task_index].OutputTarget = from_task.OutputTarget;
			this[to_task_index].OutputTargetDesc = from_task.OutputTargetDesc;
			this[to_task_index].OutputTargetID = from_task.OutputTargetID;
			this[to_task_index].PrimeGroup = from_task.PrimeGroup;
			this[to_task_index].ReplacementFound = from_task.ReplacementFound;
			this[to_task_index].SweepCycles = from_task.SweepCycles;
			this[to_task_index].SweepVolume = from_task.SweepVolume;
			this[to_task_index].vortexMix_CurrentlySelectedRackClass = from_task.vortexMix_CurrentlySelectedRackClass;
			this[to_task_index].VarValuesSet = from_task.VarValuesSet;
			this[to_task_index].WashGroup = from_task.WashGroup;

			// COPY EDIT INFORMATION FROM TASK OBJECT
			this[to_task_index].Asp_Positions = from_task.CloneAspiratePositions();
			// Positions are built by the source's Clone methods instead of being assigned, unlike
			// the values above.
			this[to_task_index].Disp_Positions = from_task.CloneDispensePositions();
			this[to_task_index].PiercerPos = from_task.ClonePiercerPositions();
			// Passing by ref requires ToolVariablesRef and VariablesRef to be fields, so from_task
			// writes its variables straight into the target entry's storage.
			from_task.CloneToolVariables(ref this[to_task_index].ToolVariablesRef);
			from_task.CloneTaskVariables(ref this[to_task_index].VariablesRef);
		}
	}
}
