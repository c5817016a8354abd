/*
 * Defines the vortex mixer's workflow variables in two places: a static setup list for the
 * controller, and entries that are added to and later removed from a task's Variables collection.
 * LoadAccVariables and RemoveAccVariables work as a pair and share no state beyond the task passed
 * in. The class has no fields.
 */
using System;
using System.Collections.Generic;
using daltaRa.Common;
using daltaRa.Tasks.Common;

namespace daltaRa.Accessories
{
  public class VortexMixerBase : IDisposable
  {
    #region Constructor

    public VortexMixerBase()
    {

    }

    #endregion Constructor

    #region Public Methods
    public void Dispose()
    {
    }
    #endregion Public Methods

    #region Common Methods for Controller
    /// <summary>
    /// Load Setup Variables
    /// </summary>
    public static List<wfTaskVariable> LoadSetupVariables()
    {
      // Builds a new list on each call, so a caller can change it without affecting later results;
      // the port choices are one pipe-separated string, with "COM 1" as the default.
      var list = new List<wfTaskVariable>
                   {
                     new wfTaskVariable("CommsPort", EnumDataType.List,
                                        "System Communications Port", "COM 1|COM 2|COM 3", "COM 1", "", 1.1m, false),
                     new wfTaskVariable("TestShaker", EnumDataType.AccVortexMixer,
                                        "Test Installed Shaker", "", "", "", 1.2m, false),
                   };
      return list;

    }

    public static void PerformTest()
    {

    }

    #endregion Common Methods for Controller

    #region Methods Used For Task

    /// <summary>
    /// Load Acc Variables
    /// </summary>
    public static void LoadAccVariables(wfTaskBase task)
    {
      var variables = new wfTaskVariables(task);

      // The setting name is cast to object so that the header entry uses the constructor overload
      // that takes an object value.
      task.Variables.Add(new wfTaskVariable("Vortex Mixer Parameters", EnumDataType.Header, "Vortex Mixer Settings", (object)EnumVarName.AccessoriesSettings, 20.0m));
      task.Variables.Add(new wfTaskVariable(EnumVarName.VortexType, EnumDataType.List, "Vortex Mixer Type", "2 Pin|4 Pin", "2 Pin", "", 20.1m, false));
      task.Variables.Add(new wfTaskVariable(EnumVarName.VortexAccTime, EnumDataType.Float, "Vortex Acceleration Time", 2, 30, 2, "Sec", 20.2m, false));
      task.Variables.Add(new wfTaskVariable(EnumVarName.VortexSpeed, EnumDataType.Float, "Vortex Speed", 60, 3570, -1, "RPM", 20.2m, false));
      task.Variables.Add(new wfTaskVariable(EnumVarName.VortexTime, EnumDataType.Int, "Vortex Time", 1, 30000, -1, "Sec", 20.2m, false));
      task.Variables.Add(new wfTaskVariable("SerialPort", EnumDataType.Int, "daltaRa Serial Port connection", 1, 3, 1, "Serial port", 20.2m, false, -1));
    }

    /// <summary>
    /// Remove Acc Variables
    /// </summary>
    public static void RemoveAccVariables(wfTaskBase task)
    {
      var variables = new wfTaskVariables(task);

      // Each key here matches a name added in LoadAccVariables, with the enum entries in their
      // string form, so adding or renaming a variable there needs the same change here.
      task.Variables.Remove("Vortex Mixer Parameters");
      task.Variables.Remove(EnumVarName.VortexType.ToString());
      task.Variables.Remove(EnumVarName.VortexAccTime.ToString());
      task.Variables.Remove(EnumVarName.VortexSpeed.ToString());
      task.Variables.Remove(EnumVarName.VortexTime.ToString());
      task.Variables.Remove("SerialPort");
    }
    #endregion 
  }
}
