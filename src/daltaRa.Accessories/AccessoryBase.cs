/*
 * Drives the accessory modules attached to the sampler by building short command strings, sending
 * them through SendAccessoryCommand and turning the replies into completion codes, states or text.
 * Each command wrapper sends once and then, while the reply reads METHOD_IN_USE, sleeps 20 ms and
 * resends; most of them then take the reply text after the command's own marker character. The
 * static SendAccessoryCommandInUse flag is the state shared by all of these calls, so overlapping
 * calls wait instead of interleaving on the link. Per-accessory behaviour lives in types named
 * daltaRa.Accessories._<class>, reached by reflection through AccCommand, LoadAccSettings and
 * ModifyTaskVariables. ResetAccessoryComms and AccessoryAddress probe with GetClassID to find
 * where each accessory sits, and store the result in the accessory's database record.
 */
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.PresentationLayer.Debug;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using repo = daltaRa.Data.SysData;
using acc = daltaRa.Common.AccData;
using sys = daltaRa.Common.SysSettings;

namespace daltaRa.Accessories
{
    /// <summary>
    /// Instances hold no state and Dispose does nothing; every member a caller needs is static.
    /// </summary>
    public class AccessoryBase : IDisposable
    {
        /// <summary>
        /// Shared by all calls to ManageCommsError, which writes every accessory comms failure to
        /// the audit trail through it.
        /// </summary>
        private static readonly AuditTrailsService _auditTrailsService = new AuditTrailsService();

        #region Constants
        /// <summary>
        /// Sentinel text that SendAccessoryCommand returns while another call holds the link; the
        /// wrappers compare the reply buffer with it to decide whether to sleep and resend.
        /// </summary>
        public const string METHOD_IN_USE = "__IN_USE__";
        /// <summary>
        /// End-of-message control character (code 4) that ends accessory replies;
        /// GetAccessoryStatus cuts the status text at it and GetClassID replaces it with spaces.
        /// </summary>
        public const char _EOM_ = (char)4;
        /// <summary>
        /// Milliseconds each wrapper sleeps between resends while the link is busy with another
        /// call.
        /// </summary>
        public const int COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE = 20;
        /// <summary>
        /// Lowest attempt count SendAccessoryCommand accepts; smaller retries values are raised to
        /// this.
        /// </summary>
        public const int SAC_MIN_RETRIES = 3;
        private enum EnumFunction { AddVariables, RemoveVariables };
        /// <summary>
        /// Milliseconds SendAccessoryCommand sleeps after the second and later failed attempts; it
        /// also acts as the marker that retries took place, which decides whether the retry icon is
        /// hidden and a CommsError audit event is written.
        /// </summary>
        public const int RETRY_SLEEP_MAX = 3500;
        #endregion

        public class StatusReply
        {
            /// <summary>
            /// The defaults describe a failed read: GetAccessoryStatus returns this object
            /// unchanged when the reply message is empty, and sets statusAsInt to 99 when there is
            /// no reply at all.
            /// </summary>
            public acc.ACC_STATE status = acc.ACC_STATE.COMMS_ERROR;
            public int statusAsInt = -1;
            public int value = -1;
        }

        public class AccDetails
        {
            public string ClassID = "";
            public int Address = -1;
            public int portOut = -1;
            public int portIn = -1;
            public int index = -1;
        }

        /// <summary>
        /// Single space that stands in for the buffer of a null response, so new string(...) never
        /// gets null and the comparison with METHOD_IN_USE fails, which ends the busy-wait loop.
        /// </summary>
        public static char[] DEFAULT_RESPONSE = { ' ' };
        /// <summary>
        /// Set for the whole length of a SendAccessoryCommand call and cleared in its finally
        /// block; a second call arriving meanwhile gets METHOD_IN_USE back at once instead of
        /// talking to the hardware.
        /// </summary>
        public static bool SendAccessoryCommandInUse = false;

        public AccessoryBase()
        {
        }

        #region IDisposable Members

        public void Dispose()
        {
        }

        #endregion
 
        /// <summary>
        /// Finds the live connection of each available accessory in two passes: serial ("S")
        /// accessories are checked on their stored port and then on ports 1 to 3, after which the
        /// daisy chain is scanned over output ports 1-4, input ports 1-4 and addresses 1-9. Found
        /// connections are written back to the database and the accessory is marked active. With an
        /// empty accClass every accessory in the repository is handled, otherwise only the one
        /// class.
        /// </summary>
        public static void ResetAccessoryComms(string accClass = "")
        {
            // Filled with all accessories or with the single one named by accClass; both passes
            // work on this same list.
            List<DbAccessory> accs = new List<DbAccessory>();
            if (accClass == "")
                accs = repo.UofW.Accessories.GetAll().ToList();
            else
                accs.Add(repo.UofW.Accessories.GetSingle(accClass));

            // OriginalPortOut is the number stored after "S"; RealPortOut is what CheckConnection
            // reports, -1 meaning no reply, and both are reset for each accessory.
            int OriginalPortOut = -1;
            int RealPortOut = -1;

            List<int> usedPortOut = new List<int>();
            List<int> usedPortIn = new List<int>();

            bool breakOut;
            bool breakChain;
            bool foundOne;
            string acc;

            // Only available accessories take part; the others keep their stored Comms.
            foreach (DbAccessory a in accs)
            {
                if (a.IsAvailable)
                {
                    RealPortOut = -1;
                    OriginalPortOut = -1;

                    if ((string)AccCommand(new object[] { null, true }, "DG_Description", a.ClassID) == String.Empty)
                    {
                        string rackName = a.AccessoryClass.RackClass.Name;
                    }

                    // Serial probing is skipped in demo mode, so demo runs never rewrite Comms.
                    if (a.Comms.StartsWith("S") && !Mode.IsDemo)
                    {
                        // A bare "S" has no port number, so RealPortOut stays -1 and every port
                        // from 1 to 3 is probed below.
                        if (a.Comms.Length > 1)
                        {
                            // Comms "S2" gives OriginalPortOut 2; the number is converted to a
                            // 16-bit value, so text that is not a number throws here.
                            OriginalPortOut = Convert.ToInt16(a.Comms.Replace("S", ""));
                            // CheckConnection is run on the accessory's own reflected type. If
                            // that type does not exist, AccCommand returns null, Convert.ToInt16
                            // turns null into 0, and the probe loop is then skipped. A stored port
                            // of 0 also sets RealPortOut to 0, which skips probing.
                            if (OriginalPortOut > 0)
                                RealPortOut = Convert.ToInt16(AccCommand(new object[] { OriginalPortOut }, "CheckConnection", a.ClassID));
                            else
                                RealPortOut = 0;
                        }

                        // Comms "S2" whose CheckConnection answers -1 leads to probes of ports 1
                        // and 3; the stored port is not tried a second time.
                        if (RealPortOut == -1)
                        {
                            for (int c = 1; c <= 3; c++)
                            {
                                if (c != OriginalPortOut)
                                {
                                    // CheckConnection may answer with a port other than the one
                                    // asked about; that answer, not c, is what gets stored.
                                    RealPortOut = Convert.ToInt16(AccCommand(new object[] { c }, "CheckConnection", a.ClassID));
                                    if (RealPortOut > -1)
                                    {
                                        // The first port that answers is saved straight away, and
                                        // the loop stops so later ports are not tried.
                                        a.Comms = string.Format("S{0}", RealPortOut);
                                        a.IsActive = true;
                                        repo.UofW.Accessories.SaveChanges();
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // The daisy-chain pass starts with no ports marked as used and with no chain found
            // yet.
            usedPortOut = new List<int>();
            usedPortIn = new List<int>();

            breakChain = false;
            breakOut = false;
            foundOne = false;
            acc = "";

            // Each port pair takes up to nine GetClassID probes, and each probe that gets no good
            // reply can spend about 4.5 s in SendAccessoryCommand's retry sleeps, so a scan over
            // empty ports is slow.
            for (int portOut = 1; portOut <= 4; portOut++)
            {
                if (!usedPortOut.Contains(portOut))
                {
                    for (int portIn = 1; portIn <= 4; portIn++)
                    {
                        // breakChain is reset for each input port and set only when a "B"
                        // accessory ends the chain on this port pair.
                        breakChain = false;
                        if (!usedPortIn.Contains(portIn))
                        {
                            foundOne = false;
                            breakOut = false;
                            // Addresses are probed in order; once one accessory has been found on
                            // this pair, the first address that fails is taken as the end of the
                            // chain.
                            for (int address = 1; address <= 9; address++)
                            {
                                // testOnly makes GetClassID return "~ERROR" text for a not-ready
                                // accessory or an empty reply instead of parsing them.
                                acc = GetClassID(address, portOut, portIn, "", true);
                                // Any reply that is not an "~ERROR" string counts as a device,
                                // even one whose class is not in the list.
                                if (!acc.StartsWith("~ERROR"))
                                {
                                    // Marking the ports makes later input-port iterations skip
                                    // this input, and later output-port iterations skip this
                                    // output. The current output port still goes on to its
                                    // remaining input ports, because usedPortOut is checked only
                                    // when an output port starts.
                                    usedPortIn.Add(portIn);
                                    usedPortOut.Add(portOut);
                                    foreach (DbAccessory a in accs)
                                    {
                                        // Only available accessories whose ClassID equals the
                                        // probed ID are updated; the first match ends the search
                                        // of the list.
                                        if (a.ClassID == acc && a.IsAvailable)
                                        {
                                            // Only "A" and "B" comms records are rewritten; other
                                            // kinds of record are left as they are even when they
                                            // match.
                                            if (a.Comms.StartsWith("A") || a.Comms.StartsWith("B"))
                                            {
                                                string prefix = a.Comms.Substring(0, 1);
                                                // An "A" accessory found on output 2, input 3,
                                                // address 1 gets Comms "A2,3,1"; the first letter is
                                                // kept.
                                                a.Comms = string.Format("{0}{1},{2},{3}", prefix, portOut, portIn, address);
                                                a.IsActive = true;
                                                repo.UofW.Accessories.SaveChanges();
                                                Console.WriteLine(string.Format("Accessory found: {0} with comms: {1}", acc, a.Comms));

                                                foundOne = true;
                                                // A "B" accessory ends the chain: the address scan
                                                // stops and the input-port loop for this output port
                                                // is left. An "A" accessory lets the scan go on to
                                                // the next address.
                                                if (a.Comms.StartsWith("B"))
                                                {
                                                    breakChain = true;
                                                    breakOut = true;
                                                    break;
                                                }
                                                else
                                                    break;
                                            }
                                        }
                                    }
                                }
                                else if (foundOne)
                                {
                                    // The first failure after a found accessory closes the chain.
                                    // Failures before any find just move on to the next address.
                                    breakOut = true;
                                }

                                if (breakOut)
                                {
                                    Console.WriteLine("Accessory Comms Daisy-Chain ended");
                                    break;
                                }
                            }
                            // Leaves the input-port loop, so the outer loop goes on to the next
                            // output port.
                            if (breakChain)
                                break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Creates daltaRa.Accessories._&lt;accessoryName&gt; by reflection and calls accMethod on
        /// it. It returns null when that type does not exist. A missing method or an exception in
        /// the method is passed to the caller.
        /// </summary>
        public static object LoadAccSettings(object[] paramaterArray, string accessoryName, string accMethod = "LoadAccSettings")
        {
            string accTypeName = string.Format("daltaRa.Accessories._{0}", accessoryName);

            object result = null;
            // Type.GetType with a name that is not assembly-qualified searches only the calling
            // assembly and the core library, so accessory types must live in this assembly to be
            // found.
            Type type = Type.GetType(accTypeName);
            if (type != null)
            {
                object classInstance = Activator.CreateInstance(type);
                result = type.GetMethod(accMethod).Invoke(classInstance, paramaterArray);
            }
            return result;
        }

        /// <summary>
        /// Creates daltaRa.Accessories._&lt;accessoryName&gt; by reflection and calls accMethod
        /// with the given arguments. It returns null when the type does not exist, and writes any
        /// failure to the debug log before throwing it again as a plain Exception.
        /// </summary>
        public static object AccCommand(object[] paramaterArray, string accMethod, string accessoryName)
        {        	
            // A new instance is made for each call, so accessory classes keep no state between
            // commands made through here.
            try
            {
                string accTypeName = string.Format("daltaRa.Accessories._{0}", accessoryName);

                object result = null;
                Type type = Type.GetType(accTypeName);
                if (type != null)
                {
                    object classInstance = Activator.CreateInstance(type);
                    result = type.GetMethod(accMethod).Invoke(classInstance, paramaterArray);
                }

                return result;
            }
            catch (TargetInvocationException e)
            {
                // A TargetInvocationException means the accessory method itself threw; its inner
                // message is used, with the "1-" prefix marking this case.
                string msg = "1-Error while communicating with accessory. " + (e.InnerException == null ? e.Message : e.InnerException.Message);
                SysDebug.WriteDebugError(msg + "\n Accessory Name: " + accessoryName + "\n Parameter Array: " + string.Join(",", paramaterArray) + "\n Exception: " + e.ToString());
                throw new Exception(msg);
            }
            catch (Exception e)
            {
                // Covers failures before the method runs, such as a missing method (GetMethod
                // returns null) or a type that cannot be created; these carry the "2-" prefix.
                string msg = "2-Error while communicating with accessory. " + e.Message;
                SysDebug.WriteDebugError(msg + "\n Accessory Name: " + accessoryName + "\n Parameter Array: " + string.Join(",", paramaterArray) + "\n Exception: " + e.ToString());
                throw new Exception(msg);
            }
        }

        /// <summary>
        /// Brings the accessory variables of a task into line with its input, aux and output deck
        /// groups. For each group that is an accessory listed in the task's matching
        /// comma-separated accessory list, the accessory's variables are loaded and it becomes the
        /// group's CurrentAccessory. For each group that is not an accessory, the previous
        /// accessory's variables are removed and CurrentAccessory is cleared. A group that is an
        /// accessory but not listed is left unchanged.
        /// </summary>
        public static void ManageAccessories(wfTaskBase task)
        {
            List<DbRack> racks;

            string rackClass = string.Empty;
            // Get attached racks
            racks = repo.UofW.Racks.GetAll().ToList();

            if (task.InputDeckGroup != null)
            {
                if (task.InputDeckGroup.IsAccessory)
                {
                    // Split does no trimming, so list entries must match RackClassID exactly, with
                    // no spaces after the commas.
                    string[] accessories = task.InputAccessories.Split(',');
                    rackClass = task.InputDeckGroup.RackClassID;
                    if (accessories.Contains(rackClass))
                    {
                        // Check if this accesry is a newer version and has reset the total available variables.
                        // Create the variables for this accessory as it was not part of the original reset by fw
                        ModifyTaskVariables(task, "LoadAccVariables", rackClass);
                        task.InputDeckGroup.CurrentAccessory = rackClass;
                    }
                }
                else
                {
                    // Remove the variables of the acc before we switch it for the one that remained behind
                    ModifyTaskVariables(task, "RemoveAccVariables", task.InputDeckGroup.CurrentAccessory);
                    task.InputDeckGroup.CurrentAccessory = "";
                }
            }
            if (task.AuxDeckGroup != null)
            {
                if (task.AuxDeckGroup.IsAccessory)
                {
                    string[] accessories = task.AuxAccessories.Split(',');
                    rackClass = task.AuxDeckGroup.RackClassID;
                    if (accessories.Contains(rackClass))
                    {
                        // Check if this accesry is a newer version and has reset the total available variables.
                        // Create the variables for this accessory as it was not part of the original reset by fw
                        ModifyTaskVariables(task, "LoadAccVariables", rackClass);
                        task.AuxDeckGroup.CurrentAccessory = rackClass;
                    }
                }
                else
                {
                    // Remove the variables of the acc before we switch it for the one that remained behind
                    ModifyTaskVariables(task, "RemoveAccVariables", task.AuxDeckGroup.CurrentAccessory);
                    task.AuxDeckGroup.CurrentAccessory = "";
                }
            }
            if (task.OutputDeckGroup != null)
            {
                if (task.OutputDeckGroup.IsAccessory)
                {
                    string[] accessories = task.OutputAccessories.Split(',');
                    rackClass = task.OutputDeckGroup.RackClassID;
                    if (accessories.Contains(rackClass))
                    {
                        // Check if this accesry is a newer version and has reset the total available variables.
                        // Create the variables for this accessory as it was not part of the original reset by fw
                        ModifyTaskVariables(task, "LoadAccVariables", rackClass);
                        task.OutputDeckGroup.CurrentAccessory = rackClass;
                    }
                }
                else
                {
                    // Remove the variables of the acc before we switch it for the one that remained behind
                    ModifyTaskVariables(task, "RemoveAccVariables", task.OutputDeckGroup.CurrentAccessory);
                    task.OutputDeckGroup.CurrentAccessory = "";
                }
            }
        }

        // Here for backward compatibility
        public static void ModifyTaskVariables(wfTaskBase task, string accMethod, string accessoryName)
        {
            // Calls accMethod on the accessory type with the task as its only argument; the method
            // is looked up by name, so an accessory type without it fails with a
            // NullReferenceException.
            string accTypeName = string.Format("daltaRa.Accessories._{0}", accessoryName);

            object[] paramaterArray = new object[] { task };
            Type type = Type.GetType(accTypeName);
            if (type != null)
            {
                object classInstance = Activator.CreateInstance(type);
                type.GetMethod(accMethod).Invoke(classInstance, paramaterArray);
            }
            // Cleared whether or not the accessory type was found, so the task is not asked to
            // reload accessories again.
            task.ReloadAccessories = false;
        }

        /// <summary>
        /// Sends the clear-fault command and reads the completion code as the decimal number that
        /// follows the CLEAR_FAULT marker in the reply.
        /// </summary>
        public static acc.COMPLETION_CODE ClearFault(int accessoryAddress, int digitalPortOut, int digitalPortIn)
        {
            string sc = "" + acc.CLEAR_FAULT;

            // The last argument is testOnly; it is false here, so this is an ordinary command and
            // not a probe.
            SamplerResponse result = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, sc, SAC_MIN_RETRIES, "", false);

            // Same busy-wait pattern as the other wrappers: a reply reading METHOD_IN_USE means
            // another call holds the link, so this one sleeps 20 ms and resends until it gets a
            // real reply or null.
            string res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
            if (res == METHOD_IN_USE)
            {
                do
                {
                    Thread.Sleep(COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE);
                    result = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, sc, SAC_MIN_RETRIES, "", false);

                    res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                } while (res == METHOD_IN_USE);
            }

            // The number is taken from the text between the first and second CLEAR_FAULT markers;
            // text that is not a number throws instead of returning an error code.
            if (result != null)
                return (acc.COMPLETION_CODE)Convert.ToInt32(result.Message.Split(acc.CLEAR_FAULT)[1]);

            return (result == null) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_NULL : ((result.Message.Length == 0) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_INVALID : acc.COMPLETION_CODE.RET_MISC_ERROR);
        }
        /// <summary>
        /// Reads one EEPROM cell and returns the reply text after the EEPROM marker, or an "~ERROR"
        /// string. The address is range-checked before anything is sent.
        /// </summary>
        public static string ReadEEPROM(
                        int EPPROMaddress, int address = 1, int portOut = 1, int portIn = 1, int retry = 5, int sac_retries = 5)
        {
            if ((EPPROMaddress < acc.MIN_EEPROM_ADDRESS) || (EPPROMaddress > acc.MAX_EEPROM_ADDRESS))
                return "~ERROR - ADDRESS OUTSIDE BOUNDS";

            // The cell address is sent as a single character with that character code; address 10
            // is sent as the character with code 10, not as the text "10".
            string message =
                    @"" + acc.EEPROM + acc.READ_EEPROM +
                            (char)EPPROMaddress;
            // sac_retries is the number of attempts passed to SendAccessoryCommand; values under 3
            // are raised to 3 there.
            SamplerResponse result = SendAccessoryCommand(address, portOut, portIn, message, sac_retries);

            string retVal = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
            if (retVal == METHOD_IN_USE)
            {
                do
                {
                    Thread.Sleep(COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE);
                    result = SendAccessoryCommand(address, portOut, portIn, message, sac_retries);

                    retVal = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                } while (retVal == METHOD_IN_USE);
            }
            // A reply whose second character is not the EEPROM marker is only logged; the value is
            // still taken from it below.
            if ((result != null) && (result.Message != null) && (result.Message[1] != acc.EEPROM))
            {
                DebugHelper.WriteDebugInfo("Accesory - READ_EEPROM - Failed: [" + result.Message + "] RETURN DATA NOT IN CORRECT FORMAT. (1)");
                Console.WriteLine("Accesory - READ_EEPROM - Failed: [" + result.Message + "] RETURN DATA NOT IN CORRECT FORMAT. (1)");
            }

            // A null response and a null message get different error texts; otherwise the text
            // between the first and second EEPROM markers is returned.
            return (result == null || result.Message == null) ? (result == null) ? "~ERROR - RESPONSE FROM SAMPLER WAS NULL" : "~ERROR - SR.MESSAGE FROM SAMPLER WAS NULL" : result.Message.Split(acc.EEPROM)[1];
        }
        /// <summary>
        /// Writes value to one EEPROM cell. It returns null both for an address out of range and
        /// for a comms failure, so callers cannot tell these apart.
        /// </summary>
        public static SamplerResponse WriteEEPROM(
                        int EPPROMaddress, int value, int address = 1, int portOut = 1, int portIn = 1)
        {
            if ((EPPROMaddress < acc.MIN_EEPROM_ADDRESS) || (EPPROMaddress > acc.MAX_EEPROM_ADDRESS))
                return null;

            // Address 5 with value 120 is sent as the marker, the write code, the character with
            // code 5, and then the digits "120".
            string sc = "" + acc.EEPROM + acc.WRITE_EEPROM + (char)EPPROMaddress + Convert.ToString(value);

            SamplerResponse result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES);

            string res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
            if (res == METHOD_IN_USE)
            {
                do
                {
                    Thread.Sleep(COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE);
                    result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES);

                    res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                } while (res == METHOD_IN_USE);
            }

            // The raw response is returned unparsed; checking the reply is left to the caller.
            return result;
        }

        /// <summary>
        /// Returns the firmware text after the GET_FIRMWARE_VERSION marker, "" in demo mode, or an
        /// "~ERROR" string.
        /// </summary>
        public static string GetFirmwareVersion(int address = 1, int portOut = 1, int portIn = 1)
        {
            // Checked before GetAccessoryStatus, which returns null in demo mode.
            if (Mode.IsDemo)
                return "";

            // The version is only asked for when the accessory reports READY; any other state,
            // including a comms error, gives the idle-state error.
            StatusReply sr = GetAccessoryStatus(address, portOut, portIn);
            if (sr.status == acc.ACC_STATE.READY)
            {
                string sc = "" + acc.GET_FIRMWARE_VERSION;

                SamplerResponse result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

                string res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                if (res == METHOD_IN_USE)
                {
                    do
                    {
                        Thread.Sleep(COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE);
                        result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

                        res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                    } while (res == METHOD_IN_USE);
                }

                // An empty message gives the invalid-data error; otherwise the text between the
                // first and second markers is returned.
                if (result != null)
                    return (result.Message.Length == 0) ? "~ERROR - INVALID SAMPLER RESPONSE DATA" : result.Message.Split(acc.GET_FIRMWARE_VERSION)[1];

                return ("~ERROR - SAMPLER RESPONSE OBJECT NULL");
            }
            else
                return ("~ERROR - NOT IN IDLE STATE - CANNOT GET FIRMWARE VERSION");
        }
        #region Accessory Commands

        /// <summary>
        /// Sends the initialise command only when forced or when the accessory reports
        /// WAITING_FOR_INIT; otherwise it returns NO_INIT without sending anything.
        /// </summary>
        public static acc.COMPLETION_CODE Initialise(int address = 1, int portOut = 1, int portIn = 1, bool forced = false)
        {
            if (Mode.IsDemo)
                return acc.COMPLETION_CODE.SUCCESS;

            // This status read also happens when forced is true, although its result then does not
            // change the outcome.
            StatusReply sr = GetAccessoryStatus(address, portOut, portIn);

            // Demo mode has already returned, so sr is not null here.
            if (forced || sr.status == acc.ACC_STATE.WAITING_FOR_INIT)
            {
                string sc = "" + acc.INITIALISE;

                SamplerResponse result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

                // Uses its own one-space array, which has the same effect as DEFAULT_RESPONSE.
                string res = new string(result == null ? new char[] { ' ' } : result.Buffer);
                if (res == METHOD_IN_USE)
                {
                    do
                    {
                        Thread.Sleep(COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE);
                        result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

                        res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                    } while (res == METHOD_IN_USE);
                }

                // The first character after the marker is cast to the code by its character code,
                // not parsed as a digit: a reply character '0' gives 48. ClearFault, SoftReset and
                // Blink parse a digit instead.
                if (result != null)
                    return (acc.COMPLETION_CODE)Convert.ToChar(result.Message.Split(acc.INITIALISE)[1].Substring(0, 1));
                return (result == null) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_NULL : ((result.Message.Length == 0) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_INVALID : acc.COMPLETION_CODE.RET_MISC_ERROR);
            }

            return acc.COMPLETION_CODE.NO_INIT;
        }
        /// <summary>
        /// Sends the ping value and succeeds when the reply carries that value plus one.
        /// </summary>
        public static acc.COMPLETION_CODE Ping(
                        int pingVal = 0x92, int address = 1, int portOut = 1, int portIn = 1)
        {
            if (Mode.IsDemo)
                return acc.COMPLETION_CODE.SUCCESS;

            // The module is expected to answer with the ping value plus one. The check below reads
            // the digits of that value from position 1 after the PING marker.
            int newPingVal = pingVal + 1;
            // pingVal is appended as decimal text, so the default 0x92 is sent as "146".
            string sc = "" + acc.PING + pingVal;

            SamplerResponse result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

            string res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
            if (res == METHOD_IN_USE)
            {
                do
                {
                    Thread.Sleep(COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE);
                    result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

                    res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                } while (res == METHOD_IN_USE);
            }
            // With the default 146, newPingVal is 147, so three characters are read starting at
            // index 1 of the text after the PING marker; a post-marker text such as "x147" gives
            // 147 and SUCCESS. A reply too short for this throws instead of returning a code.
            if (result != null && Convert.ToInt32(result.Message.Split(acc.PING)[1].Substring(1, newPingVal.ToString().Length)) == newPingVal)
                return acc.COMPLETION_CODE.SUCCESS;

            return (result == null) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_NULL : ((result.Message.Length == 0) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_INVALID : acc.COMPLETION_CODE.RET_MISC_ERROR);
        }
        /// <summary>
        /// Returns the raw status response, or null in demo mode or when every attempt fails.
        /// </summary>
        public static SamplerResponse GetStatus(int address = 1, int portOut = 1, int portIn = 1)
        {
            if (Mode.IsDemo)
                return null;

            string sc = "" + acc.GET_STATUS;

            SamplerResponse result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

            string res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
            if (res == METHOD_IN_USE)
            {
                do
                {
                    Thread.Sleep(COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE);
                    result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

                    res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                } while (res == METHOD_IN_USE);
            }

            // The same as returning result; null is passed through unchanged.
            return (result != null) ? result : null;
        }
        /// <summary>
        /// Parses the status reply into a StatusReply: the state from the first digit after the
        /// GET_STATUS marker and, if there is one, a value from the second digit. It returns null
        /// in demo mode, so callers that run in demo must check first.
        /// </summary>
        public static StatusReply GetAccessoryStatus(int address = 1, int portOut = 1, int portIn = 1)
        {
            if (Mode.IsDemo)
                return null;

            StatusReply soc = new StatusReply();
            SamplerResponse sr = GetStatus(address, portOut, portIn);
            // No reply at all gives statusAsInt 99 with COMMS_ERROR, which callers can tell apart
            // from the -1 left by an empty reply.
            if (sr == null)
            {
                soc.statusAsInt = 99;
                soc.status = acc.ACC_STATE.COMMS_ERROR;
            }
            else
            {
                // An empty message keeps the defaults (COMMS_ERROR, -1, -1).
                if (sr.Message.Length > 0)
                {
                    // Expect a return string as "Q<char>"
                    string s = sr.Message.Split(acc.GET_STATUS)[1].Split(_EOM_)[0];
                    // Text "35" followed by the end-of-message character gives statusAsInt 3,
                    // status (ACC_STATE)3 and value 5; only single digits are read, and a
                    // character that is not a digit throws.
                    soc.statusAsInt = Convert.ToInt32(s.Substring(0, 1));
                    soc.status = (acc.ACC_STATE)soc.statusAsInt;

                    if (s.Length > 1)
                        soc.value = Convert.ToInt32(s.Substring(1, 1));
                }
            }

            return soc;
        }
        /// <summary>
        /// Sends the soft-reset command and reads the code from the single digit at index 1 after
        /// the SOFT_RESET marker; the character at index 0 is skipped.
        /// </summary>
        public static acc.COMPLETION_CODE SoftReset(
                        int address = 1, int portOut = 1, int portIn = 1)
        {
            if (Mode.IsDemo)
                return acc.COMPLETION_CODE.SUCCESS;

            string sc = "" + acc.SOFT_RESET;

            SamplerResponse result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

            string res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
            if (res == METHOD_IN_USE)
            {
                do
                {
                    Thread.Sleep(COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE);
                    result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

                    res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                } while (res == METHOD_IN_USE);
            }

            // The post-marker text must be at least two characters long, or Substring throws.
            if (result != null)
                return (acc.COMPLETION_CODE)Convert.ToInt32(result.Message.Split(acc.SOFT_RESET)[1].Substring(1, 1));

            return (result == null) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_NULL : ((result.Message.Length == 0) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_INVALID : acc.COMPLETION_CODE.RET_MISC_ERROR);
        }
        /// <summary>
        /// Makes the accessory LED blink for the given number of seconds. There is no demo check
        /// here; in demo mode SendAccessoryCommand returns null, so the result is
        /// ACC_ERROR_RESPONSE_NULL.
        /// </summary>
        public static acc.COMPLETION_CODE Blink(
                        int seconds, int address, int portOut, int portIn)
        {
            // seconds is appended as decimal text, so 5 is sent as the digit "5" after the
            // LED_BLINK marker.
            string sc = "" + acc.LED_BLINK + seconds;

            SamplerResponse result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

            string res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
            if (res == METHOD_IN_USE)
            {
                do
                {
                    Thread.Sleep(COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE);
                    result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

                    res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                } while (res == METHOD_IN_USE);
            }

            // The code is the digit at index 1 after the marker, parsed the same way as in
            // SoftReset.
            if (result != null)
                return (acc.COMPLETION_CODE)Convert.ToInt32(result.Message.Split(acc.LED_BLINK)[1].Substring(1, 1));

            return (result == null) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_NULL : ((result.Message.Length == 0) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_INVALID : acc.COMPLETION_CODE.RET_MISC_ERROR);
        }
        /// <summary>
        /// Asks the module at an address for its class ID and returns it, or an "~ERROR" string
        /// that callers detect by its prefix. testOnly turns a not-ready accessory and an empty
        /// reply into errors instead of parsing them, which is how the scans use it.
        /// </summary>
        public static string GetClassID(
                        int accessoryAddress, int portOut, int portIn, string callingClassID = "", bool testOnly = false)
        {
            string sc = "" + acc.GET_CLASS_ID;

            // callingClassID and testOnly go only to the first attempt; the busy-wait resends
            // below pass "" and false.
            SamplerResponse result = SendAccessoryCommand(accessoryAddress, portOut, portIn, sc, SAC_MIN_RETRIES, callingClassID, testOnly);

            string res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
            if (res == METHOD_IN_USE)
            {
                do
                {
                    Thread.Sleep(COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE);
                    result = SendAccessoryCommand(accessoryAddress, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

                    res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                } while (res == METHOD_IN_USE);
            }

            if (result != null)
            {
                // Outside testOnly, an empty message goes straight to the Split below.
                if (testOnly)
                {

                    if (result.CompletionCode == CompletionCode.EIMStatusNotReady)
                        return "~ERROR - ACCESSRY NOT READY";

                    if (result.Message.Length == 0)
                        return "~ERROR - INVALID SAMPLER RESPONSE DATA";
                }
                // Takes the text between the first and second GET_CLASS_ID markers.
                string s = result.Message.Split(acc.GET_CLASS_ID)[1];

                // End-of-message characters become spaces, and Trim then removes them from both
                // ends.
                s = s.Replace(_EOM_, ' ').Trim();

                // Only IDs longer than three characters are accepted; a shorter one gives "~ERROR
                // - UNKNOWN".
                if (s.Length > 3)
                    return s;

            }

            return (result == null) ? "~ERROR - SAMPLER RESPONSE OBJECT NULL" : "~ERROR - UNKNOWN";
        }
        /// <summary>
        /// Sends abort. Without waitForIdle it returns the code from the reply; with it, the reply
        /// code is ignored and the status is polled until the accessory is READY.
        /// </summary>
        public static acc.COMPLETION_CODE Abort(
                        int address = 1, int portOut = 1, int portIn = 1, bool waitForIdle = false)
        {
            string sc = "" + acc.ABORT;

            SamplerResponse result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

            string res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
            if (res == METHOD_IN_USE)
            {
                do
                {
                    Thread.Sleep(COMMS_RETRY_SLEEP_FOR_METHOD_IN_USE);
                    result = SendAccessoryCommand(address, portOut, portIn, sc, SAC_MIN_RETRIES, "", false);

                    res = new string(result == null ? DEFAULT_RESPONSE : result.Buffer);
                } while (res == METHOD_IN_USE);
            }

            if (result != null)
            {
                // The code is the digit at index 1 after the ABORT marker, parsed as in SoftReset.
                if (!waitForIdle)
                    return (acc.COMPLETION_CODE)Convert.ToInt32(result.Message.Split(acc.ABORT)[1].Substring(1, 1));

                // GetAccessoryStatus returns null only in demo mode, and then SendAccessoryCommand
                // has already returned null, so this loop is not reached.
                acc.ACC_STATE state = acc.ACC_STATE.INVALID_STATE;
                int i = 0;
                // Polls every 100 ms. A COMMS_ERROR status does not stop the loop; it keeps
                // polling until READY or the limit.
                do
                {
                    state = GetAccessoryStatus(address, portOut, portIn).status;
                    Thread.Sleep(100);
                    // i reaches 51 on the 51st poll, so about 5.1 s of sleep plus the comms time
                    // of each status read passes before COMMS_ERR is returned.
                    if (++i > 50)
                        return acc.COMPLETION_CODE.COMMS_ERR;

                } while (state != acc.ACC_STATE.READY);

                return acc.COMPLETION_CODE.SUCCESS;
            }

            return (result == null) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_NULL : ((result.Message.Length == 0) ? acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_INVALID : acc.COMPLETION_CODE.RET_MISC_ERROR);
        }
        #endregion

        /// <summary>
        /// Sends one command to the module at the given ports and address, and returns the first
        /// reply whose second character echoes the command's first character. Otherwise it retries
        /// and returns null after logging a comms error. With the minimum of 3 attempts, a link
        /// that never answers costs 1000 ms, then 3500 ms of sleep, and then a third attempt.
        /// classID and testOnly are taken but not read in this body.
        /// </summary>
        public static SamplerResponse SendAccessoryCommand(
                        int accessoryAddress, int digitalPortOut, int digitalPortIn, string command,
                        int retries = SAC_MIN_RETRIES, string classID = "", bool testOnly = false)
        {
            // Returned before the flag is touched, so this early return leaves the current
            // holder's flag set.
            if (SendAccessoryCommandInUse)
                return new SamplerResponse(METHOD_IN_USE);

            // Set before the demo check, and cleared by the finally block on every path, including
            // the demo return and exceptions.
            SendAccessoryCommandInUse = true;
            try
            {
                SamplerResponse result = null;
                int sleepSwitch = 1000;
                int tryNo = 1;
                bool retCommandFound = false;
                // In demo mode nothing is sent, and every wrapper then sees a null result.
                if (Mode.IsDemo)
                    return null;

                if (retries < SAC_MIN_RETRIES)
                    retries = SAC_MIN_RETRIES;

                do
                {
                    // Each attempt goes through the sampler's single instance.
                    result = daltaRaSampler.Instance.Accessory_Comms(digitalPortOut, digitalPortIn, accessoryAddress, command, true);

                    if ((result != null) && (result.Message.Length > 1))
                    {
                        // The assignment records whether the echo matched. A reply of one
                        // character or less, or one that echoes a different command, counts as a
                        // failed attempt.
                        if (retCommandFound = result.Message[1] == command[0])
                        {
                            // sleepSwitch reaches 3500 only after the second failed attempt, so
                            // success on attempt 2 is not logged, but success on attempt 3 or
                            // later writes a CommsError audit event and hides the retry icon.
                            // Status polls never change the icon.
                            if (sleepSwitch == RETRY_SLEEP_MAX)
                            {
                                ManageCommsError(command, EnumAuditEventLabel.CommsError);
                                if (command[0].ToString() != acc.GET_STATUS.ToString())
                                    Commands.CommandBase.Graphic(EnumGraphicCommandID.GFX_ICON_VISIBLE, "0");
                            }
                            return result;
                        }
                     }

                     // IF first Try fails, change the icon to show retries
                    if (tryNo == retries)
                        break;

                    // From the second failed attempt on, the "Querying Accessory..." icon is shown
                    // (except for status commands), and the wait becomes RETRY_SLEEP_MAX instead
                    // of 1000 ms.
                    if (tryNo > 1)
                    {
                        if (command[0].ToString() != acc.GET_STATUS.ToString())
                            Commands.CommandBase.Graphic(EnumGraphicCommandID.GFX_ICON_VISIBLE, "1, Querying Accessory...");

                        sleepSwitch = RETRY_SLEEP_MAX;
                    }

                    // The sleep follows the tryNo == retries check, so the last attempt is not
                    // followed by a sleep.
                    Thread.Sleep(sleepSwitch);

                    if (retCommandFound)
                        break;

                } while (tryNo++ < retries);

                // The icon is shown only when a retry raised sleepSwitch, so it is hidden again
                // only in that case.
                if (sleepSwitch == RETRY_SLEEP_MAX)
                {
                    if (command[0].ToString() != acc.GET_STATUS.ToString())
                        Commands.CommandBase.Graphic(EnumGraphicCommandID.GFX_ICON_VISIBLE, "0");
                }

                // Show and log a comms error
                ManageCommsError(command, EnumAuditEventLabel.CommsErrorFailed);

                return null;
            }
            finally
            {
                SendAccessoryCommandInUse = false;
            }
        }

        /// <summary>
        /// Writes an accessory comms audit event. When the VortexMixer reports bad firmware, the
        /// message comes from one shared CommsErrorManager, created on the first error and updated
        /// on later ones, instead of from the command text.
        /// </summary>
        public static void ManageCommsError(string command, EnumAuditEventLabel eventLabel)
        {
            // eventLabel CommsError means the command worked after long retries, and the suffix
            // names the 3500 ms sleep; any other label is logged as unsuccessful.
            if (!Common.AppGlobals.VortexMixer.BadFirmwareBeingUsed())
            {
                string suffix = (eventLabel == EnumAuditEventLabel.CommsError) ? "-> Sleep(" + RETRY_SLEEP_MAX + ") used." : "-> Unsuccessful.";
                _auditTrailsService.AddAuditEvent("AccessoryComms", eventLabel.ToString(), new object[] { "SendAccessoryCommand(" + command + ") " + suffix });
            }
            else
            {
                // The manager lives in AppGlobals and outlives this call, so errors build up in it
                // across commands.
                if(Common.AppGlobals.VortexMixer.cem == null)
                    Common.AppGlobals.VortexMixer.cem = new Common.AppGlobals.VortexMixer.CommsErrorManager(command);
                else
                    Common.AppGlobals.VortexMixer.cem.Update(command);

                _auditTrailsService.AddAuditEvent("AccessoryComms", eventLabel.ToString(), new object[] { Common.AppGlobals.VortexMixer.cem.GetCommsErrorMsg()});
            }
        }

        /// <summary>
        /// Turns a response into a completion code: the reply's second character must equal retCmd,
        /// and the third character holds the code.
        /// </summary>
        private static acc.COMPLETION_CODE GetCompletionCode(SamplerResponse sr, string retCmd)
        {
            if (sr == null)
                return acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_NULL;
            else
            {
                // At least three characters are needed (one before the echo, the echo, the code);
                // shorter replies give RET_MISC_ERROR.
                if (sr.Message.Length > 2)
                {
                    if (retCmd == sr.Message[1].ToString())
                    {
                        char c = sr.Message[2];
                        // A digit character '0'-'9' (0x30-0x39) gives its digit value, so '3'
                        // gives 3; any other character gives its character code, so 'a' gives 97.
                        int state = ((int)c > 0x2F && (int)c < 0x3A) ? Convert.ToInt16(c.ToString()) : Convert.ToInt16(c);
                        if (ValidCompletionCode(state))
                            return (acc.COMPLETION_CODE)state;

                        return acc.COMPLETION_CODE.RET_MISC_ERROR;
                    }
                }

                return acc.COMPLETION_CODE.RET_MISC_ERROR;
            }
        }

        /// <summary>
        /// Reports whether a non-serial accessory of this class answers a status request with a
        /// zero completion code. Serial ("S") accessories and unknown classes always give false.
        /// </summary>
        public static bool AccessoryClassConnected(string accessoryClass)
        {
            DbAccessory accessory = repo.UofW.Accessories.GetSingle(a => a.ClassID == accessoryClass);

            if (accessory == null)
                return false;

            // The ports and address come from the stored record; a port that is not set stays -1
            // and is passed on as -1.
            if (!accessory.Comms.StartsWith("S"))
            {
                int result;

                int portIn = -1;
                if (accessory.InputPort > -1)
                    portIn = accessory.InputPort;

                int portOut = -1;
                if (accessory.OutputPort > -1)
                    portOut = accessory.OutputPort;

                // When no address is stored, one is searched for and written to the database, even
                // when the search gives -1; a later call then searches again.
                int address = -1;
                if (accessory.Address > -1)
                    address = accessory.Address;
                else
                {
                    // AccessoryAddress takes portIn before portOut, the reverse of the order used
                    // by GetStatus.
                    address = AccessoryAddress(accessoryClass, portIn, portOut);
                    accessory.Address = address;
                    repo.UofW.Accessories.SaveChanges();
                }

                // In demo mode the search returns 1, but GetStatus then returns null, so the
                // result is still false.
                if (address == -1)
                    return false;
                else
                {
                    SamplerResponse status = AccessoryBase.GetStatus(address, portOut, portIn);
                    if (status == null)
                        return false;
                    // The sampler's completion code, cast to int, is what is tested here; the
                    // accessory's own reply text is not parsed.
                    result = (int)status.CompletionCode;
                    if (result == 0)
                        return true;
                    else
                    {
                        // A non-zero code sends the Batch command through the reflected "7720"
                        // accessory type with this address and these ports, and still returns
                        // false; an exception from that call reaches the caller.
                        AccessoryBase.AccCommand(new object[] { address, portOut, portIn }, acc.HeaterCooler.Commands.Batch.ToString(), "7720");
                        return false;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Probes addresses 1 to 20 and returns the first one whose class ID equals accessoryClass,
        /// or -1. Each address with no reply can spend about 4.5 s in retries, so a full miss costs
        /// about 90 s of sleep.
        /// </summary>
        public static int AccessoryAddress(string accessoryClass, int portIn, int portOut)
        {
            // In demo mode the first pass returns address 1.
            for (int address = 1; address <= 20; address++)
            {
                if (GetClassID(address, portOut, portIn, "", false) == accessoryClass || Mode.IsDemo)
                    return address;
            }

            return -1;
        }

        /// <summary>
        /// Accepts codes from SUCCESS up to SUCCESS + 6, and from 96 up to ACC_ERROR_RESPONSE_NULL;
        /// GetCompletionCode maps any other value to RET_MISC_ERROR.
        /// </summary>
        private static bool ValidCompletionCode(int state)
        {
            return (
                        (state >= (int)acc.COMPLETION_CODE.SUCCESS &&
                            state <= (int)acc.COMPLETION_CODE.SUCCESS + 6)
                        ||
                        (state >= 96 &&
                            state <= (int)acc.COMPLETION_CODE.ACC_ERROR_RESPONSE_NULL)
                    );
        }

        public static bool SetLowPowerModeForFGRP(int offTimeSec)
        {
            return true;
        }

        /// <summary>
        /// Sends the sampler command "I,&lt;seconds&gt;" until it returns Success, with 50 ms
        /// between attempts.
        /// </summary>
        private static bool SetLowPowerMode(int offTimeSec)
        {
            // The do-while runs retries + 1 times: 21 attempts for -2 and 11 for any other value.
            int retries = offTimeSec == -2 ? 20 : 10;
            int secs = offTimeSec;

            string cmd = string.Format("{0},{1}", "I", secs);
            do
            {
                if (daltaRaSampler.Instance.SendCommand_Command(cmd).CompletionCode == CompletionCode.Success)
                    return true;

                Thread.Sleep(50);
            } while (retries-- > 0);

            // Only reached when every attempt failed; the failure is logged and false is returned.
            DebugHelper.WriteDebugError(string.Format("Could not set [P_MOTOR_OFF_TIME]: Tried to set to value '{0}'.", offTimeSec));
            return false;
        }

        /// <summary>
        /// Moves the foot out of the mixer's way for a wait of the given length. A "4 Pin" mixer
        /// always goes to the front of the wash. Other mixers go there only for waits over 30 s;
        /// shorter waits only lower or raise Z in place.
        /// </summary>
        public static CompletionCode MoveFootAwayFromMixer(int seconds, string mixerType = "2 Pin")
        {
            if (mixerType == "4 Pin")
                return Commands.ToolCommands.Instance.MoveToolToFrontOfWash(true, false, true, true);

            // 45 s moves the foot to the front; 600 s does the same and also calls
            // SetLowPowerModeForFGRP, whose result is ignored; 20 s takes the Z-only path below.
            if (seconds > 30)
            {
                // Move foot to front and set low power mode on FGRP.
                CompletionCode ret = Commands.ToolCommands.Instance.MoveToolToFrontOfWash(true, false, true, true);
                if (seconds > 590)
                    SetLowPowerModeForFGRP(-1);
                return ret;
            }
            else
            {
                // Need to move foot to an XY and not Home.
                float zPos = Commands.CommandBase.Optimized_Zpos(-11, true, false, -1f);
                // Heights below zero are clamped, so -3.2 becomes 0.
                if (zPos < 0)
                    zPos = 0;
                // Only the Z target and Speed.Z carry computed values; most other position
                // arguments are -1000f or -1, and the move ignores probe prohibits.
                return Commands.MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, zPos, Speed.Z,
                        -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, -1000f, -1,
                        -1000f, -1000f, -1,
                        -1000f, 0f, -1000f, 0f, "All",
                        daltaRaSampler.FootMoveMode.IgnoreProbesProhibits
                );
            }
        }
    }
}
