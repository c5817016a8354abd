#region Using Directives

using System;
using System.Collections.Generic;

using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Tasks.Common;

#endregion

namespace daltaRa.Workflow
{
    public class ToolsDataModel : IDisposable
    {
        private static ToolsDataModel m_instance = null;

        /// <summary>
        /// The singleton instance to the object
        /// </summary>
        public static ToolsDataModel Instance
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new ToolsDataModel();
                }
                return m_instance;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        #region Protected methods

        /// <summary>
        /// dispose the data model
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// virtual dispose method
        /// </summary>
        /// <param name="disposing"> true to dispose </param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
            }
        }

        #endregion

        /// <summary>
        /// method to find the selected tools and install them as required
        /// </summary>
        /// <param name="workflow"></param>
        /// <param name="gripperTool"></param>
        public void AddSimulationTools(wfWorkflow workflow, DbTool gripperTool = null)
        {
            // Park positions are given out from 1 upward in task order, after the gripper if there
            // is one. Every tool that is not used ends up uninstalled.
            List<wfTaskBase> tasks = workflow.GetTaskList();

            // set all the tools to not installed 
            int toolPostion = 0;
            bool found = false;
            List<string> toolSerialLogger = new List<string>();
            UninstallAllTools();

            // Install the gripper tool
            if (gripperTool != null)
            {
                toolPostion++;
                InstallTool(gripperTool.SerialNo, toolPostion); 
                toolSerialLogger.Add(gripperTool.SerialNo);
            }

            string serialNo = "";

            // go through the task list and install the tools used
            foreach (wfTaskBase task in tasks)
            {
                serialNo = task.ToolSerialNo;
                if (string.IsNullOrEmpty(serialNo))
                {
                    continue;
                }
                // XT tools share a single designation
                if (SysData.UofW.Tools.GetSingle(task.ToolSerialNo).ToolClass.ToolType.ToString().StartsWith("XT"))
                {
                    serialNo = "#0001";
                }

                found = false;
                //make sure we don't install multiple tools of the same type
                for (int index = 0; index < toolSerialLogger.Count; index++)
                {
                    if (serialNo == toolSerialLogger[index])
                    {
                        found = true;
                        break;
                    }
                }
                if (found == false)
                {
                    toolSerialLogger.Add(serialNo);

                    toolPostion++;
                    InstallTool(serialNo, toolPostion);
                }      
            }
        }

        /// <summary>
        /// Unlike AddSimulationTools, this neither uninstalls first nor skips repeats. A tool used
        /// by several tasks is reinstalled each time and ends at the last position given to it.
        /// </summary>
        public void ResetWFTools(wfWorkflow workflow)
        {
            List<wfTaskBase> tasks = workflow.GetTaskList();

            int toolPostion = 0;
            foreach (wfTaskBase task in tasks)
            {
                if (!string.IsNullOrEmpty(task.ToolSerialNo))
                {
                    toolPostion++;
                    InstallTool(task.ToolSerialNo, toolPostion);
                }
            }
        }

        /// <summary>
        /// method to install a tool
        /// </summary>
        /// <param name="serialNo"></param>
        public bool InstallTool(string serialNo, int parkPosition)
        {
            // check whether the serial number exists
            if (SysData.UofW.Tools.ContainsSerialNo(serialNo))
            {
                DbTool toolToMod = SysData.UofW.Tools.GetSingle(serialNo, true);
                toolToMod.ParkPosition = parkPosition;
                SysData.UofW.Tools.SaveChanges();
            }
            else
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// method to uninstall all available tools
        /// </summary>
        public void UninstallAllTools()
        {
            // -1 is the value that marks a tool as not installed.
            IEnumerable<DbTool> db_tools = SysData.UofW.Tools.GetAll();

            foreach (DbTool tool in db_tools)
            {
                if (tool.ParkPosition != -1)
                {
                    tool.ParkPosition = -1;
                    SysData.UofW.Tools.SaveChanges();
                }
            }
            SysData.UofW.Tools.SaveChanges();
        }
    }
}
