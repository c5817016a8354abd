/*
 * Registers task types from assemblies into the SysData.UofW.Tasks repository and keeps those
 * records in step with the loaded code. The Import overloads form a chain: directory, then DLL
 * file, then assembly, then each type marked with wfTaskAttribute, then an instance built by
 * wfTaskFactory whose TaskID, Version and settings decide whether a record is added, updated or
 * left alone. RemoveUnwantedTasks deletes records whose DLL is no longer beside the executable.
 * RunChecksum is a separate development-time check that warns when the public names of a class
 * change. The two static fields are shared by every instance of the manager.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.IO;
using System.Windows.Forms;
using daltaRa.Data;

using daltaRa.Tasks.Common;
using daltaRa.Database;
using daltaRa.Common;
using daltaRa.Commands;
using System.Security.Cryptography;

namespace daltaRa.Tasks.Common
{
    public class wfTaskManager : IDisposable
    {

        #region Members
        #region Properties
        /// <summary>
        /// Gets and sets the tool that was preivously used. Used mainly for ShareSettings executing default values for the
        /// last used tool when switching between tools,
        /// </summary>
        public static wfTaskBase previousToolTask;
        /// <summary>
        /// Gets and sets the current task that is being used. 
        /// </summary>
        public static wfTaskBase activeTask;

        #region daltaRaGeneralOptions

        #endregion
        #endregion

        #region Variables

        #endregion
        #endregion

        #region Methods
        public wfTaskManager()

        {
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Holds no resources of its own; subclasses can override this to release theirs.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {

        }
        /// <summary>
        /// Scans the application base directory with the folder overload below.
        /// </summary>
        public void Import()
        {
            // Assuming all tools are in same folder as the BaseDirectory
            string folder = daltaRaSpecialFolders.BaseDirectory;

            Import(new DirectoryInfo(folder));
        }
        /// <summary>
        /// Resolves the assembly by display name through Assembly.Load, unlike the FileInfo
        /// overload, which loads from an explicit path.
        /// </summary>
        public void Import(string assemblyName)
        {
            Assembly assembly = Assembly.Load(assemblyName);
            Import(assembly);
        }
        public void Import(DirectoryInfo folderInfo)
        {
            // Only the top folder is searched. Any DLL whose file name contains "Task" is loaded,
            // for example "daltaRa.Tasks.Common.dll".
            FileInfo[] fileInfo = folderInfo.GetFiles("*Task*.dll");


            for (int i = 0; i < fileInfo.Length; i++)
            {

                Import(fileInfo[i]);
            }
        }
        
        public void Import(FileInfo fileInfo)
        {
            Assembly assembly = Assembly.LoadFrom(fileInfo.FullName);
            Import(assembly);
        }

        public void Import(Assembly assembly)
        {
            // An exception from GetTypes or from a later step propagates to the caller and stops
            // the folder loop, so later files are not imported.
            Type[] types = assembly.GetTypes();

            foreach (var item in types)
            {
                // check for class attribute
                var attributes = Attribute.GetCustomAttribute(item, typeof(wfTaskAttribute));
                // Only types marked with wfTaskAttribute are registered; all other types in the
                // assembly are skipped.
                if (attributes != null)
                {
                    string assemblyQualifiedName = Assembly.CreateQualifiedName(assembly.FullName, item.Name);

                    Import(item);
                }
            }
        }
        public void Import(Type type)
        {
            // Create an instance of the tool to get the tool ID from which we will compare in
            // the Tools repository
            wfTaskBase task = wfTaskFactory.Create(type);


            Import(type, task);
        }

        /// <summary>
        /// Matching is by TaskID. An existing record whose Version differs in either direction is
        /// overwritten from the type and task. With an equal Version, it is saved only if one of
        /// the seven compared fields changed. Otherwise a new record is added.
        /// </summary>
        public void Import(Type type, wfTaskBase task)
        {
            DbTask dbItem = null;
            if (SysData.UofW.Tasks.Contains(task.TaskID))
            {
                dbItem = SysData.UofW.Tasks.GetSingle(task.TaskID);
                // Update only if we have a new version
                if (dbItem.Version == task.Version)
                {
                    if (dbItem.AssemblyQualifiedName == type.AssemblyQualifiedName
                        && dbItem.FullName == type.FullName
                        && dbItem.BaseName == task.BaseName
                        && dbItem.FileName == type.Module.Name
                        && dbItem.IsVisible == task.IsVisible 
                        && dbItem.EditTaskType==task.EditTaskType
                        && dbItem.SortOrder == task.SortOrder)
                    {
                        // do nothing changed.
                    }
                    else
                    {
                        dbItem.AssemblyQualifiedName = type.AssemblyQualifiedName;
                        dbItem.FullName = type.FullName;
                        dbItem.BaseName = task.BaseName;
                        // Module.Name is the file name of the DLL, which RemoveUnwantedTasks later
                        // joins with the base directory to test whether the file still exists.
                        dbItem.FileName = type.Module.Name;
                        dbItem.IsVisible = task.IsVisible;
                        dbItem.EditTaskType = task.EditTaskType;
                        dbItem.SortOrder = task.SortOrder;

                        SysData.UofW.Tasks.SaveChanges();
                    }
                }
                else
                {
                    dbItem.Version = task.Version;
                    dbItem.BaseName = task.BaseName;
                    dbItem.FullName = type.FullName;
                    dbItem.AssemblyQualifiedName = type.AssemblyQualifiedName;
                    dbItem.FileName = type.Module.Name;
                    dbItem.EditTaskType = task.EditTaskType;
                    dbItem.IsVisible = task.IsVisible;
                    dbItem.SortOrder = task.SortOrder;
                    SysData.UofW.Tasks.SaveChanges();
                }
            }
            else
            {
                daltaRaDateTime currentDate = new daltaRaDateTime();
                dbItem = DbTask.Create();
                // CreatedDate is stored as UTC ticks of the date parsed back from
                // daltaRaDateTime's standard string, so it has only the precision that string
                // carries.
                dbItem.CreatedDate = DateTime.Parse(currentDate.GetStandardDateString(false)).ToUniversalTime().Ticks;
                dbItem.Version = task.Version;
                dbItem.BaseName = task.BaseName;           
                dbItem.FullName = type.FullName;
                dbItem.AssemblyQualifiedName = type.AssemblyQualifiedName;
                // TaskID is written only on creation; updates keep the key already stored.
                dbItem.TaskID = task.TaskID;
                dbItem.FileName = type.Module.Name;
                dbItem.EditTaskType = task.EditTaskType;
                dbItem.IsVisible = task.IsVisible;
                dbItem.SortOrder = task.SortOrder;
                SysData.UofW.Tasks.Add(dbItem);
                SysData.UofW.Tasks.SaveChanges();
            }
        }
        public void RemoveUnwantedTasks()
        {
            // When uninstalling remove tasks
            // Find out where exe is running from.
            string folder = daltaRaSpecialFolders.BaseDirectory;

            // Only care if we are in the Program Files folder
            if (!folder.Contains("Program Files"))
                return;

            var dbTasks = SysData.UofW.Tasks;
            // The records are copied into a list first, so deleting from the repository inside the
            // loop does not disturb the iteration.
            List<DbTask> tasks = dbTasks.SelectAll().ToList();
            try
            {
                for (int i = 0; i < tasks.Count; i++)
                {
                    DbTask item = tasks[i];
                    string filename = Path.Combine(folder, item.FileName);

                    FileInfo fi = new FileInfo(filename);

                    if (!fi.Exists)
                    {
                        dbTasks.Delete(item);
                        SysDebug.WriteDebugInfo(string.Format("Removing TaskID={0}, Name={1} from database.", item.TaskID, item.BaseName));
                    }
                }
                // All deletions are saved once, after the loop. An exception earlier in the loop
                // is only logged, and this call is skipped.
                dbTasks.SaveChanges();
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugError(ex);
            }
            finally
            {
                // The list is cleared in every case, including after a logged exception.
                tasks.Clear();
                tasks = null;
            }
        }


        #endregion

        #region TasksDefence

        /// <summary>
        /// Used for Developer-Defence. Allows developers to detect any changes to key-variables in their classes 
        /// that may be indicative of incomplete code in classes such as wfTasks and wfTaskGroups 
        /// </summary>
        /// <param name="type"></param>
        public static void RunChecksum(Type type, string infoOnWhatDeveloperNeedsToDo="", bool killAppOnError=true)
        {
            if (AppGlobals.runningFromVisualStudio==true)
            {
                // The baseline file sits three directories above the current directory, a location
                // that depends on the working directory when run from the IDE.
                string filename = Directory.GetCurrentDirectory() + @"\..\..\..\wfTB_CS.sys";
                string fileContents = "";
                long checksumOfFieldNames = 0;
                try
                {
                    // Without binding flags these calls return public members only. The member
                    // list also contains the fields and properties, so their names count twice.
                    List<string> fieldNamesList = type.GetFields().Select(field => field.Name).ToList(); //reflect using .NET 4.0 LINQ 
                    List<string> memberNamesList = type.GetMembers().Select(field => field.Name).ToList(); //reflect using .NET 4.0 LINQ 
                    List<string> propertyNamesList = type.GetProperties().Select(field => field.Name).ToList(); //reflect using .NET 4.0 LINQ 

                    int memberListLength = 0; int propertyListLength = 0;

                    for (int i = 0; i < fieldNamesList.Count; i++)
                    {
                        checksumOfFieldNames = checksumOfFieldNames + fieldNamesList[i].Length;
                    }
                    for (int i = 0; i < memberNamesList.Count; i++)
                    {
                        memberListLength = memberListLength + memberNamesList[i].Length;
                    }
                    for (int i = 0; i < propertyNamesList.Count; i++)
                    {
                        propertyListLength = propertyListLength + propertyNamesList[i].Length;
                    }

                    // The checksum is the sum of name lengths across the three lists. Field names
                    // totalling 6 characters, member names 40 and property names 10 give 56.
                    // Different names of equal total length give the same value.
                    checksumOfFieldNames = checksumOfFieldNames + memberListLength + propertyListLength;
                }
                catch
                {
                    // A reflection failure is ignored, and whatever sum was reached so far is
                    // compared.
                    ;
                }


                if (File.Exists(filename))
                {
                    try
                    {
                        fileContents = File.ReadAllText(filename);
                    }
                    catch
                    {
                        fileContents = "-1"; //NO READ ACCESS
                    }
                }
                else
                {
                    // On the first run the checksum is only recorded as the baseline, and no
                    // warning is shown.
                    File.WriteAllText(filename, string.Format("{0}", checksumOfFieldNames));
                    return;
                }


                // The file is expected to hold just the decimal number written by this method;
                // other text makes Convert.ToInt32 throw, which is not caught here.
                if (fileContents == "") fileContents = "0";//no access, used for defence.
                long fileChecksum = Convert.ToInt32(fileContents);

                if (fileChecksum != checksumOfFieldNames)
                {
                    // The new value is written before warning, so a given change triggers the
                    // popup only once.
                    File.WriteAllText(filename, string.Format("{0}", checksumOfFieldNames));   
                    
                    // -1 marks a failed read; that case shows a file error and never passes
                    // killAppOnError on.
                    if(fileChecksum==-1)
                    {
                        AppGlobals.ShowDeveloperWarningPopup(string.Format("File Open Error: {0}\r\nPlease check if file exists and is not read-only or being used.",filename),false);
                        return;
                    }

                    // The class name is the last dot-separated segment of the type name, so
                    // "daltaRa.Tasks.Common.wfTaskGroup" gives "wfTaskGroup".
                    string className=type.ToString().Split('.')[type.ToString().Split('.').Length-1];
                    // The developer header is added only when instructions were passed in.
                    string extInfoOnWhatDeveloperNeedsToDo = infoOnWhatDeveloperNeedsToDo.Length > 0 ? "DEVELOPER: YOU MUST DO THE FOLOWING BEFORE COMMITTING ANY CHANGES IN CLASS[" + className + "]\r\n" : "";

                    AppGlobals.ShowDeveloperWarningPopup("A change has been detected in class [" + className + "]\r\n"+
                        "If you have added a field, property, List etc, ensure to update wfTaskGroup->Clone() and/or wfTasks->Clone() methods if required.\r\n"+
                        "\r\nº" + extInfoOnWhatDeveloperNeedsToDo + infoOnWhatDeveloperNeedsToDo, killAppOnError);

                }
            }
            else
            {
                // Outside the IDE the method does nothing.
                ;//release build;
            }
        }

        #endregion
        
 

    }



}
