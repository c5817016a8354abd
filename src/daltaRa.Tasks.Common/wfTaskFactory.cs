/*
 * Creates task objects by turning a task name or stored record into a runtime type and
 * instantiating it. The string overload looks up the repository record by BaseName and returns
 * null when there is none. The DbTask overload rebuilds the type from the record's stored
 * qualified name. The Type overload calls the type's parameterless constructor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TelroLix.Core;
using System.Windows.Forms;
using daltaRa.Data;
using daltaRa.Common;

using daltaRa.Tasks.Common;
using daltaRa.Database;
using System.Reflection;

namespace daltaRa.Tasks.Common
{
    public class wfTaskFactory
    {
        public static wfTaskBase Create(string taskName)
        {
            // Verify this tool task exists in the repository
            if (!SysData.UofW.Tasks.Contains(c => c.BaseName == taskName))
            {
                return null;
            }

            // Get dbItem for task
            List<DbTask> items = SysData.UofW.Tasks.SelectByExp(c => c.BaseName == taskName).ToList();
            if (items.Count == 0)
                return null;
            else
                return Create(items[0]);
        }


        public static wfTaskBase Create(DbTask dbTask)
        {
            string qualifiedName = dbTask.AssemblyQualifiedName;
            // For "A.B.MyTask, MyTasks, Version=..." the type name is "A.B.MyTask" and the
            // assembly part is " MyTasks"; the version and later parts are ignored.
            string[] split = qualifiedName.Split(',');
            string fullName = split[0];
            Assembly assembly = Assembly.Load(split[1]);
            Type type = assembly.GetType(fullName);

            return Create(type);
        }

        public static wfTaskBase Create(Type type)
        {
            wfTaskBase tool = null;

            try
            {
                // send right params
                object[] parameters = null;
                // A null argument array selects the parameterless constructor, and ignoreCase is
                // true for the type-name lookup.
                tool = (wfTaskBase)type.Assembly.CreateInstance(type.FullName, true, BindingFlags.CreateInstance, null, parameters, null, null);
            }
            catch
            {
                throw;
            }
            return tool;
        }
    }
}
