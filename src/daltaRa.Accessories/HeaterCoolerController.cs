/*
 * Drives a temperature control unit over the sampler's accessory link through one shared
 * controller object. Each unit's address and ports live in AccData.HeaterCooler.AccComms at its
 * unit index. SetPorts fills a slot from the accessories database, and AdjustPorts replaces each
 * -1 address or port argument with the value from the slot of the current unit,
 * HeaterCoolerUnitID, before a command is sent. Commands are a letter followed by a number, sent
 * through SendAccessoryCommand. Text replies are cut after the echoed letter, up to the EOT
 * character. In demo mode most methods report success without sending anything.
 */
using System;
using System.Linq;
using System.Windows.Forms;



using daltaRa.Data;

using daltaRa.Common;
using System.Threading;
using daltaRa.Sampler;
using daltaRa.Database;


namespace daltaRa.Accessories
{
    public class HeaterCoolerController : AccessoryBase, IDisposable
    {
        /// <summary>
        /// Index into AccComms that AdjustPorts reads for each command. It starts at 0 and changes
        /// only when a SetPorts overload configures a slot that was empty.
        /// </summary>
        public int HeaterCoolerUnitID;

        /// <summary>to return a single instance</summary>
        private static HeaterCoolerController m_instance;


        /// <summary>public access to the single instance</summary>
        public static HeaterCoolerController Instance
        {
            // Synchronized on a static accessor locks on the type, so two threads making the first
            // get still create only one instance.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                // if the single instance is still null
                if (m_instance == null)
                {
                    // create a new instance
                    m_instance = new HeaterCoolerController();
                }
                // return the single instance
                return m_instance;
            }
            // The assigned value is ignored. Any assignment, such as null, disposes and clears the
            // current instance, and the next get builds a new one.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                // if a single instance exists
                if (m_instance != null)
                {
                    // call the dispose method
                    m_instance.Dispose();
                    // and then set the instance to null
                    m_instance = null;
                }
            }
        }

        /// <summary>
        /// Returns the same fixed text whatever deck group or flag is passed.
        /// </summary>
        public string DG_Description(wfDeckGroup dg = null, bool forManual = false) { return "Heater-Cooler Unit"; }



        /// <summary>
        /// Configures a unit from its database record of class "7717", looked up by the full UnitID
        /// text, and makes it the current unit.
        /// </summary>
        public int SetPorts(string UnitID = "0", int address = -1, int portOut = -1, int portIn = -1)
        {
            DbAccessory aField = null;
            // The index is the text before the first colon: "2:xyz" gives 2, while the whole
            // "2:xyz" is the record key used below. Text that is not a number makes
            // Convert.ToInt16 throw.
            var unitIndex = Convert.ToInt16(UnitID.Split(':')[0]);

            // An index past the end of AccComms falls through to configuration like an empty slot.
            if (AccData.HeaterCooler.AccComms.Count <= unitIndex || AccData.HeaterCooler.AccComms[unitIndex] == null || AccData.HeaterCooler.AccComms[unitIndex].portOut == -1)
            {
                aField = SysData.UofW.Accessories.GetSingleByClassAndID("7717", UnitID);
                if (aField != null)
                {
                    Common.AccData.HeaterCooler.Comms oAcc = new Common.AccData.HeaterCooler.Comms();
                    // Each argument left at -1 takes the database value and any other value
                    // overrides it, so a caller can change one port and keep the rest.
                    if (portOut == -1) oAcc.portOut = aField.OutputPort; else oAcc.portOut = portOut;
                    if (portIn == -1) oAcc.portIn = aField.InputPort; else oAcc.portIn = portIn;
                    if (address == -1) oAcc.address = aField.Address; else oAcc.address = address;

                    // The slot is replaced in place, padding the list with empty slots as needed,
                    // so every other unit keeps its index.
                    while (AccData.HeaterCooler.AccComms.Count <= unitIndex) AccData.HeaterCooler.AccComms.Add(null);
                    AccData.HeaterCooler.AccComms[unitIndex] = oAcc;
                    this.HeaterCoolerUnitID = unitIndex;


                    return this.HeaterCoolerUnitID;
                }
            }


            // -1 means nothing changed: either the slot was already configured or no record
            // matched.
            return -1;
        }

        /// <summary>
        /// Configures a unit from the record named "7720-" plus its index, for example "7720-1" for
        /// unit 1, instead of the string overload's class "7717" lookup.
        /// </summary>
        public int SetPorts(int UnitID = -1, int address = -1, int portOut = -1, int portIn = -1)
        {
            // In demo mode AccComms is left untouched and 0 is returned.
            if (Mode.IsDemo) return 0;

            
            if (UnitID == -1) UnitID = 0;

            // Unlike the string overload, a slot that exists with portOut -1 counts as configured
            // here, so only a missing or null slot is filled.
            if (AccData.HeaterCooler.AccComms.Count - 1 < UnitID || AccData.HeaterCooler.AccComms[UnitID] == null)
            {
                Common.AccData.HeaterCooler.Comms oAcc = new Common.AccData.HeaterCooler.Comms();
                // The record is fetched once for each value still at -1. An explicit argument
                // skips its lookup.
                if (portIn == -1) oAcc.portIn = SysData.UofW.Accessories.GetSingle("7720-" + UnitID).InputPort; else oAcc.portIn = portIn;
                if (portOut == -1) oAcc.portOut = SysData.UofW.Accessories.GetSingle("7720-" + UnitID).OutputPort; else oAcc.portOut = portOut;
                if (address == -1) oAcc.address = SysData.UofW.Accessories.GetSingle("7720-" + UnitID).Address; else oAcc.address = address;

                while (AccData.HeaterCooler.AccComms.Count <= UnitID) AccData.HeaterCooler.AccComms.Add(null);
                AccData.HeaterCooler.AccComms[UnitID] = oAcc;
                this.HeaterCoolerUnitID = UnitID;


                return this.HeaterCoolerUnitID;
            }


            // -1 means the slot already held settings, and HeaterCoolerUnitID keeps its previous
            // value.
            return -1;
        }



        /// <summary>
        /// Fills each ref argument still at -1 from the current unit's slot and leaves explicit
        /// values as given. The command methods call it before sending.
        /// </summary>
        private void AdjustPorts(ref int address, ref int portOut, ref int portIn)
        {
            if (Mode.IsDemo) return;


            // An unconfigured current unit triggers its own configuration, and the values are
            // then read from the current index.
            if (AccData.HeaterCooler.AccComms.Count <= this.HeaterCoolerUnitID || AccData.HeaterCooler.AccComms[this.HeaterCoolerUnitID] == null || AccData.HeaterCooler.AccComms[this.HeaterCoolerUnitID].address == -1)
            {
                // The int argument selects the int overload, so the lookup uses the "7720-" record
                // key.
                SetPorts(this.HeaterCoolerUnitID);
            }
            // A value is replaced only while it is -1, so a second call on variables that are
            // already resolved changes nothing.
            if (address == -1) address = AccData.HeaterCooler.AccComms[this.HeaterCoolerUnitID].address;
            if (portOut == -1) portOut = AccData.HeaterCooler.AccComms[this.HeaterCoolerUnitID].portOut;
            if (portIn == -1) portIn = AccData.HeaterCooler.AccComms[this.HeaterCoolerUnitID].portIn;

        }
        /// <summary>
        /// Initialises the temperature control unit
        /// </summary>
        public int Initialize(int HCUnitID, int address = -1, int portOut = -1, int portIn = -1)
        {
            // The unit is configured and made current only if its slot is empty. AdjustPorts then
            // resolves the arguments from the current unit.
            SetPorts(HCUnitID, address, portOut, portIn);

            AdjustPorts(ref address, ref portOut, ref portIn);

            int _returnCode = -1; int i = 0;
            // Demo mode reports status 1 without contacting the unit. SetPorts and AdjustPorts
            // have already returned early in demo.
            if (Mode.IsDemo) return 1;
            _returnCode = Return_Status(address, portOut, portIn);
            // A status of 0 or less, including the -1 for an unreadable reply, triggers another
            // attempt. The test i++ < 5 passes five times, so the body runs at most six times, and
            // a positive status ends the loop early.
            do
            {
                if (_returnCode <= 0)
                {
                    // The status is reread after every Initialise, after a 2 s wait when
                    // Initialise reports COM_PORT.
                    if (Initialise(address, portOut, portIn) == AccData.COMPLETION_CODE.COM_PORT) // reconnection required
                    {
                        Thread.Sleep(2000);
                    }
                    _returnCode = Return_Status(address, portOut, portIn);
                }
                else break;

            } while (i++ < 5);


            // The last status read is returned, so 0 or -1 after all attempts reaches the caller
            // unchanged.
            return _returnCode;


        }

        #region Status

        /// <summary>
        /// Returns the heater-cooler current status
        /// </summary>
        public int Return_Status(int address = -1, int portOut = -1, int portIn = -1)
        {

            // Returns the first digit of the status text, or -1 when the reply is missing, reports
            // an error or is not a status reply.
            AdjustPorts(ref address, ref portOut, ref portIn);



            SamplerResponse response = GetStatus(address, portOut, portIn);



            // The null test comes before the completion code is read, so a null response
            // returns -1.
            if (response != null && response.CompletionCode == CompletionCode.NO_ERROR)
                if (response != null && response.Message.Length > 1 && response.Message[1] == 'Q')
                {
                    // The status is the text after the first 'Q' up to EOT. For a reply whose
                    // second character is Q followed by "2" and EOT, statusText is "2" and 2 is
                    // returned.
                    string statusText = response.Message.Split('Q')[1].Split((char)ASCII.EOT)[0];
                    if (statusText != string.Empty)
                    {
                        // Only the first character is parsed. A non-digit there makes
                        // Convert.ToInt16 throw a FormatException instead of returning -1.
                        return Convert.ToInt16(statusText.Substring(0, 1));
                    }
                }

            return -1;

        }
        #endregion

        #region Temperatures
        /// <summary>
        /// Sets a one-temperature profile: T1 and T2 both get t1, with the hold time and end mode
        /// sent between and after them.
        /// </summary>
        public bool Set_Isocratic_Temp(float t1, int holdTime, AccData.HeaterCooler.EnumEndMode endMode = AccData.HeaterCooler.EnumEndMode.EndToHold, int address = -1, int portOut = -1, int portIn = -1)
        {
            // Resolving the ports once here passes concrete values to each Set_ call, so their own
            // AdjustPorts calls change nothing.
            AdjustPorts(ref address, ref portOut, ref portIn);

            int count = 0;

            // The && chain in the while test stops at the first command that fails, and the next
            // attempt resends the whole sequence from T1.
            do
            {
                // count is checked before each attempt. Attempts with count 0 to 3 run and the
                // fifth check throws, so the sequence gets four complete tries.
                if (count++ > 3)
                {
                    throw new Exception(string.Format("[TEMP CONTROL UNIT:]Isocratic Tempertaure setting failed:|{0}", t1));
                }
            } while (!(this.Set_T1_Temp(t1, address, portOut, portIn) &&
                this.Set_Hold_Time(holdTime, address, portOut, portIn) &&
                this.Set_T2_Temp(t1, address, portOut, portIn) &&
                this.Set_EndMode(endMode, address, portOut, portIn)));

            return true;
        }
        /// <summary>
        /// Sets a two-temperature profile: T1, then the hold time, then T2, with the same four-try
        /// retry and exception as Set_Isocratic_Temp.
        /// </summary>
        public bool Set_Gradient_Temp(float t1, int holdTime, float t2, AccData.HeaterCooler.EnumEndMode endMode, int address = -1, int portOut = -1, int portIn = -1)
        {
            AdjustPorts(ref address, ref portOut, ref portIn);

            int count = 0;
            // verify
            do
            {
                // The end mode is sent only when its name contains HOLD or ROOM. Any other name
                // counts as success without sending a command.
                if (count++ > 3)
                {
                    throw new Exception(string.Format("[TEMP CONTROL UNIT:]Gradient Tempertaure setting failed:|{0}", t1));
                }
            } while (!(this.Set_T1_Temp(t1, address, portOut, portIn) &&
                this.Set_Hold_Time(holdTime, address, portOut, portIn) &&
                this.Set_T2_Temp(t2, address, portOut, portIn) &&
                (endMode.ToString().ToUpper().Contains("HOLD") ?
                this.Set_EndMode(endMode, address, portOut, portIn) :
                (!endMode.ToString().ToUpper().Contains("ROOM") ||
                this.Set_EndMode(endMode, address, portOut, portIn)))));
            return true;
        }

        /// <summary>
        /// Writes three parameters with the O command. Each is the digit 1, a parameter number and
        /// a value run together: "O1152000", "O11630" and "O1175". The responses are not checked.
        /// </summary>
        public void SetFastmode(int address = -1, int portOut = -1, int portIn = -1)
        {
            AdjustPorts(ref address, ref portOut, ref portIn);
            SendAccessoryCommand(address, portOut, portIn, "O" + string.Format("{0}{1}{2}", 1, 15, 2000));
            SendAccessoryCommand(address, portOut, portIn, "O" + string.Format("{0}{1}{2}", 1, 16, 30));
            SendAccessoryCommand(address, portOut, portIn, "O" + string.Format("{0}{1}{2}", 1, 17, 5));



        }/// <summary>
        /// Sets the Isocratic (T1) temperature
        /// </summary>
        public bool Set_T1_Temp(float t1, int address = -1, int portOut = -1, int portIn = -1)
        {
            // Demo mode reports success without storing or sending the temperature.
            if (Mode.IsDemo) return true;


            AdjustPorts(ref address, ref portOut, ref portIn);


            // The stored value is in hundredths, matching the command sent on the next line:
            // 37.5 stores 3750.
            Common.AccData.HeaterCooler.Temp1 = (int)(t1 * 100);

            // The command carries t1 * 100 with default float formatting, for example "A2500" for
            // 25. Success is judged only by the completion code.
            SamplerResponse response = SendAccessoryCommand(address, portOut, portIn, "A" + string.Format("{0}", t1 * 100));
            return response.CompletionCode == CompletionCode.NO_ERROR;
        }

        /// <summary>
        /// Sets the Gradient (T2) temperature
        /// </summary>

        public bool Set_T2_Temp(float t2, int address = -1, int portOut = -1, int portIn = -1)
        {
            if (Mode.IsDemo) return true;

            AdjustPorts(ref address, ref portOut, ref portIn);

            // As with Temp1, the stored Temp2 is in hundredths and matches the value sent.
            Common.AccData.HeaterCooler.Temp2 = (int)(t2 * 100);

            // Same form with the letter B, for example "B4000" for 40.
            SamplerResponse response = SendAccessoryCommand(address, portOut, portIn, "B" + string.Format("{0}", t2 * 100));
            return response.CompletionCode == CompletionCode.NO_ERROR;

        }

        /// <summary>
        /// Sets the Hold time (HT) (in s)
        /// </summary>
        public bool Set_Hold_Time(int holdTime, int address = -1, int portOut = -1, int portIn = -1)
        {
            if (Mode.IsDemo) return true;

            AdjustPorts(ref address, ref portOut, ref portIn);
            // The hold time is sent as given, for example "K60" for 60.
            SamplerResponse response = SendAccessoryCommand(address, portOut, portIn, "K" + string.Format("{0}", holdTime));
            return response.CompletionCode == CompletionCode.NO_ERROR;
        }
        /// <summary>
        /// Sets the end mode
        /// </summary>
        public bool Set_EndMode(AccData.HeaterCooler.EnumEndMode endMode, int address = -1, int portOut = -1, int portIn = -1)
        {
            if (Mode.IsDemo) return true;

            AdjustPorts(ref address, ref portOut, ref portIn);
            // The end mode is sent as its numeric enum value after L.
            SamplerResponse response = SendAccessoryCommand(address, portOut, portIn, "L" + string.Format("{0}", (int)endMode));
            return response.CompletionCode == CompletionCode.NO_ERROR;
        }

        /// <summary>
        /// Sets the Tempertaure tolerance (T in as tempertaure) 
        /// </summary>
        public bool Set_TempToolerance(int tolerance, int address = -1, int portOut = -1, int portIn = -1)
        {
            if (Mode.IsDemo) return true;

            AdjustPorts(ref address, ref portOut, ref portIn);

            // The tolerance is written as parameter 14: a tolerance of 2 sends "O1142".
            SamplerResponse response = SendAccessoryCommand(address, portOut, portIn, "O" + string.Format("{0}{1}{2}", 1, 14, tolerance));
            return response.CompletionCode == CompletionCode.NO_ERROR;
        }
        /// <summary>
        /// Returns the text after the echoed command character up to EOT, or ResponseCheck's error
        /// text when the reply is null or empty.
        /// </summary>
        public string Get_Rack_Temp(int address = -1, int portOut = -1, int portIn = -1)
        {
            SamplerResponse _resp = null;

            AdjustPorts(ref address, ref portOut, ref portIn);

            _resp = SendAccessoryCommand(address, portOut, portIn, char.ConvertFromUtf32(74));
            string _reply = ResponseCheck(_resp);

            // If the reply lacks the command character, Split yields a single part and index 1
            // throws IndexOutOfRangeException.
            if (_reply == "OK")
                return _resp.Message.Split((char)74)[1].Split((char)ASCII.EOT)[0];


            return _reply;
        }
        /// <summary>
        /// Returns the current temperature set point.
        /// </summary>
        public string Get_Set_Temp(int address = -1, int portOut = -1, int portIn = -1)
        {

            SamplerResponse _resp = null;

            AdjustPorts(ref address, ref portOut, ref portIn);

            // "D2" asks for the set point, and the value is read after the first 'D' of the reply.
            _resp = SendAccessoryCommand(address, portOut, portIn, "D" + string.Format("{0}", 2));
            string _reply = ResponseCheck(_resp);
            if (_reply == "OK")
                return _resp.Message.Split('D')[1].Split((char)ASCII.EOT)[0];

            return _reply;
        }
        /// <summary>
        /// Returns the rack signal
        /// </summary>
        public string Get_Rack_Signal(int address = -1, int portOut = -1, int portIn = -1)
        {
            SamplerResponse _resp = null;

            AdjustPorts(ref address, ref portOut, ref portIn);

            // "V1" requests the signal, and the value is read after the first 'V' of the reply.
            _resp = SendAccessoryCommand(address, portOut, portIn, "V" + string.Format("{0}", 1));
            string _reply = ResponseCheck(_resp);
            if (_reply == "OK")
                return _resp.Message.Split('V')[1].Split((char)ASCII.EOT)[0];

            return _reply;
        }
        #endregion
        #region Start Cycle
        /// <summary>
        /// Start the method in temperature mode.
        /// </summary>
        public bool Start(int address = -1, int portOut = -1, int portIn = -1)
        {
            SamplerResponse _resp = null;

            if (Mode.IsDemo)
            {
                // Demo mode takes its response from StartDemo instead of the unit.
                _resp = Commands.HeaterCooler7720.StartDemo();
            }
            else
            {
                AdjustPorts(ref address, ref portOut, ref portIn);

                // Formatting an empty string adds nothing, so the bare letter G is sent.
                _resp = SendAccessoryCommand(address, portOut, portIn, "G" + string.Format("{0}", ""));
            }

            // The cycle time and the HeaterCooler background process are recorded in both demo and
            // live mode, before the completion code is checked, so they are set even when the unit
            // refuses the start.
            Common.AccData.HeaterCooler.Temp_CycleTime = DateTime.Now;
            Common.BackgroundProcesses.AddBackgroundProcess(BackgroundProcesses.ActiveProcess.HeaterCooler);
            return _resp.CompletionCode == CompletionCode.NO_ERROR;

        }

        #endregion
        #region Stop Cycle
        /// <summary>
        /// Stop the method in temperature mode
        /// </summary>
        public bool Abort(int address = -1, int portOut = -1, int portIn = -1)
        {
            // A demo abort reports success without sending anything.
            if (Mode.IsDemo) return true;

            AdjustPorts(ref address, ref portOut, ref portIn);
            // X is sent with no argument.
            SamplerResponse response = SendAccessoryCommand(address, portOut, portIn, "X" + string.Format("{0}", ""));
            return response.CompletionCode == CompletionCode.NO_ERROR;
        }
        #endregion
        #region Task commands
        // The Temperature Control task sends these by the names of AccData.HeaterCooler.Commands
        // (AccessoryBase.AccCommand, class "7720"): the unit's commands above under those names.

        public bool TemperatureOFF(int address = -1, int portOut = -1, int portIn = -1)
        {
            // Turning the temperature off sends the same X command as Abort.
            return Abort(address, portOut, portIn);
        }

        public bool SetTempProbeError(int tolerance, int address = -1, int portOut = -1, int portIn = -1)
        {
            return Set_TempToolerance(tolerance, address, portOut, portIn);
        }

        public bool SetSingleTemperature(float t1, int holdTime, AccData.HeaterCooler.EnumEndMode endMode, int address = -1, int portOut = -1, int portIn = -1)
        {
            return Set_Isocratic_Temp(t1, holdTime, endMode, address, portOut, portIn);
        }

        /// <summary>
        /// endMode is the task's End Mode text: "Temperature Hold" ends on Hold, the others Off.
        /// </summary>
        public bool SetDualTempProfile(float t1, int holdTime, float t2, string endMode, int address = -1, int portOut = -1, int portIn = -1)
        {
            // Only Hold or Off reach Set_Gradient_Temp from here. The name Off contains neither
            // HOLD nor ROOM, so an end mode without "hold" in its text sends no L command.
            return Set_Gradient_Temp(t1, holdTime, t2, endMode.ToUpper().Contains("HOLD") ? AccData.HeaterCooler.EnumEndMode.Hold : AccData.HeaterCooler.EnumEndMode.Off, address, portOut, portIn);
        }

        public bool InitTempController(int address = -1, int portOut = -1, int portIn = -1)
        {
            // This runs Start, not Initialize, so no status check or retry takes place.
            return Start(address, portOut, portIn);
        }
        #endregion
        #region Checks
        /// <summary>
        /// Returns "OK" for a non-null response with a non-empty message. Otherwise it returns an
        /// error text starting with "~ERROR", which the Get_ methods pass back to their callers.
        /// </summary>
        public string ResponseCheck(SamplerResponse sr)
        {
            string _reply = "";
            if (sr != null && sr.Message.Length > 0)
                return "OK";
            else if (sr == null) _reply = "~ERROR - RESPONSE FROM SAMPLER WAS NULL";
            else if (sr.Message.Length == 0) _reply = "~ERROR - THE SAMPLER RESPONSE OBJECT CONTAINED INVALID OR INCOMPLETE RETURN DATA";
            else _reply = "~ERROR - UNKNOWN";

            return _reply;
        }

        #endregion
        #region Read_Write_Parameter
        /// <summary>
        /// Returns the current parameter value
        /// </summary>
        public string Read_Write_Parameter(int ReadWrite, int paramAddress, int address = -1, int portOut = -1, int portIn = -1)
        {
            AdjustPorts(ref address, ref portOut, ref portIn);
            SamplerResponse _resp = null;

            // The flag and parameter number are joined without a separator: ReadWrite 1 with
            // parameter 14 sends "O114".
            _resp = SendAccessoryCommand(address, portOut, portIn, "O" + string.Format("{0}{1}", ReadWrite, paramAddress));
            string _reply = ResponseCheck(_resp);

            // On "OK" the value is the text after the first 'O' up to EOT. Otherwise the error
            // text is returned.
            if (_reply == "OK")
                return _resp.Message.Split('O')[1].Split((char)ASCII.EOT)[0];

            return _reply;
        }
        #endregion
        public class CMDID
        {
        }



    }
}
