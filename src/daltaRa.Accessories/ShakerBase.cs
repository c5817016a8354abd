/*
 * Defines the setup and per-task variables for a shaker accessory and reads them back from a task.
 * LoadSetupVariables builds the accessory-level setup list. LoadAccVariables adds a widget entry
 * and four shaker settings to a task, and RemoveAccVariables removes them again by the same names.
 * LoadvariablesFromTask reads those settings back and looks up the comms type of the rack class
 * and the position of the accessory in SysData, so LoadAccVariables must have run on that task
 * first.
 */
using System;
using System.Collections.Generic;
using daltaRa.BusinessLayer;
using daltaRa.Tasks.Common;
using daltaRa.Data;
using daltaRa.Common;
using TelroLix.Core;

namespace daltaRa.Accessories
{
    public class ShakerBase : IDisposable
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        public ShakerBase()
        {
           
        }

        public void Dispose()
        {
            
        }

        public static List<wfTaskVariable> LoadSetupVariables()
        {
            // The CommsPort entry lists its choices in one string separated by '|', and its next
            // argument repeats "COM 1" from that list; the TestShaker entry is of Button type and
            // leaves those strings empty.
            var lstAccSetup = new List<wfTaskVariable>()
                                  {
                                      new wfTaskVariable("CommsPort",
                                                         EnumDataType.Varchar,
                                                         "System Communications Port",
                                                         "COM 1|COM 2|COM 3", 
                                                         "COM 1", 
                                                         "", 
                                                         1.1m,
                                                         false),
                                                         new wfTaskVariable("TestShaker",
                                                         EnumDataType.Button,
                                                         "Test Installed Shaker",
                                                         "" , 
                                                         "" , 
                                                         "", 
                                                         1.2m ,
                                                         false)                                      
                                  };
            return lstAccSetup;
        }

        public static void PerformTest()
        {
        }

        /// <summary>
        /// Load the acc parameters that are needed by this acc class
        /// </summary>
        /// <param name="task"></param>
        public static void LoadAccVariables(wfTaskBase task)
        {
            var tv = new wfTaskVariables(task);           
            // RemoveAccVariables takes these five variables out by the same names, so renaming one
            // here means renaming it there too.
            task.Variables.Add(new wfTaskVariable("Shaker Parameters", EnumDataType.Widget, "Shaker Settings", EnumVarName.Widget, 20.0m));
            // Acceleration gets the pair 2 and 30 in Sec, speed 60 and 3570 in RPM, and duration 1
            // and 30000 in Sec as an Integer type.
            task.Variables.Add(new wfTaskVariable(EnumVarName.Acceleration, EnumDataType.Float, "Shaker Acceleration Time", 2f, 30f, 2, "Sec", 20.2m, false));
            task.Variables.Add(new wfTaskVariable(EnumVarName.Speed, EnumDataType.Float, "Shaker Speed", 60f, 3570f, -1, "RPM", 20.2m, false));
            task.Variables.Add(new wfTaskVariable(EnumVarName.Duration, EnumDataType.Integer, "Shake Time", 1f, 30000f, -1, "Sec", 20.2m, false));

            // SerialPort is keyed by a string literal rather than an EnumVarName, and the same
            // literal is used to remove and read it.
            task.Variables.Add(new wfTaskVariable("SerialPort", EnumDataType.Integer, "daltaRa Serial Port connection", 1f, 3f, 1, "Serial port", 20.2m, false,-1));
        }
     
        /// <summary>
        /// Remove the acc parameters that are needed by this acc class
        /// </summary>
        /// <param name="task"></param>
        public static void RemoveAccVariables(wfTaskBase task)
        {
            var tv = new wfTaskVariables(task);
            // The enum-named settings are removed by their ToString names, and the widget and
            // serial port by their literals.
            task.Variables.Remove("Shaker Parameters");
            task.Variables.Remove(EnumVarName.Acceleration.ToString());
            task.Variables.Remove(EnumVarName.Speed.ToString());
            task.Variables.Remove(EnumVarName.Duration.ToString());
            task.Variables.Remove("SerialPort");
        }

        public static void LoadvariablesFromTask(wfTaskBase task)
        {
            // These lookups depend on the variables added by LoadAccVariables being present on
            // this task.
            var acceleration = task.Variables[EnumVarName.Acceleration].SingleValue;
            var speed = task.Variables[EnumVarName.Speed].SingleValue;
            var duration = task.Variables[EnumVarName.Duration].SingleValue;


            int comsport = task.Variables["SerialPort"].IntegerValue;

            // Only the part of AccessoryID before the first '-' is used as the rack class key, so
            // "ABC-3" looks up "ABC"; an ID with no '-' is used whole.
            string[] arr = task.AccessoryID.Split('-');
            string CommsType = SysData.UofW.RackClasses.GetSingle(arr[0]).CommsType;
            
            //Get the position for a non-positional acc.
            string position = SysData.UofW.Accessories.GetSingle(task.AccessoryID).Position.ToString();


        }


    }
}
