/*
 * Turns each instrument command or response, given as comma-separated text, into a log record that
 * also carries the current workflow context. It then writes the buffered records to a daily CSV
 * file and zips older daily files on a background thread. AddCommandLogEvent builds the record
 * from WF_RUN_TIME.WorkflowRunTimeData, AppGlobals and the decode helpers, and hands it to the
 * shared CommandLogs store. WriteToCommandLogsCSVFile later drains a copy of that store into the
 * file under a static lock. Position fields are converted from motor steps to millimetres with the
 * static DriveSystemValues, or with fixed defaults when those values are not set. The second
 * namespace holds shared string constants and enums whose many alias members share numeric values.
 */
using CsvHelper.Configuration;
using daltaRa;
using Ionic.Zip;
using TelroLix.Core;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Threading;

namespace daltaRa.Common.CommandLogs
{
    /// <summary>
    /// Stateless apart from its static locks and the zip-completion flag, so any instance gives the
    /// same results. Each logged message passes through AddCommandLogEvent, and the file is only
    /// touched by the write and zip methods.
    /// </summary>
    public class CommandLogsService
    {
        public CommandLogsService()
        {

        }

        /// <summary>
        /// Adds exactly one CommandLogEvent to CommandLogs for every call, even when building the
        /// record fails. commandType is expected to be "IN" (response) or "OUT" (command). Any
        /// other value still logs, but with an empty decoded text.
        /// </summary>
        public void AddCommandLogEvent(string commandType, string commandId, string message, string messageDetails = "")
        {
            // Stays null until the whole object initializer has succeeded. The catch block
            // therefore never sees a half-built record and starts from a fresh one.
            CommandLogEvent commandLogEvent = null;
            try
            {
                // Joins the element with the report details in brackets only when both are
                // non-empty. For example, "Tube" with details "abc" gives "Tube, [abc]", while an
                // empty element gives "" even when details exist.
                string taskProcedureActionElement = (WF_RUN_TIME.WorkflowRunTimeData.TaskProcedureActionElement != "") ? WF_RUN_TIME.WorkflowRunTimeData.TaskProcedureActionElement + ((WF_RUN_TIME.WorkflowRunTimeData.WorkflowReportEventDetails != "") ? ", [" + WF_RUN_TIME.WorkflowRunTimeData.WorkflowReportEventDetails + "]" : "") : "";

                // For an outgoing "L" (plunger) command the decoded text comes first, then a
                // newline and the caller's details. Every other case puts the details first and
                // appends the decoded text with no separator. For example, details "x" and decoded
                // "FZ EXTEND" give "xFZ EXTEND".
                string commandResponseText = (commandType == "OUT" && message.Split(',')[0] == "L") ?
                    DecodeMessage(commandType, message) + "\n" + messageDetails : messageDetails + DecodeMessage(commandType, message);
                // TimeStamp uses a 12-hour clock with AM/PM and milliseconds under the invariant
                // culture. Task reads "Name, Idx: n" only when a task name is set and its index is
                // 0 or more. SystemInfo reads "SW:v|FW:f|SN:s", with the FW and SN parts left out
                // when empty.
                CommandLogEvent commandLog = new CommandLogEvent()
                {
                    TimeStamp = DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss:fff tt", CultureInfo.InvariantCulture),
                    Workflow = WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID,
                    WorkflowStatus = WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus,
                    TaskGroupIndex = WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex,
                    Task = ((WF_RUN_TIME.WorkflowRunTimeData.TaskName != "") && (WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup > -1)) ? string.Format("{0}, Idx: {1}", WF_RUN_TIME.WorkflowRunTimeData.TaskName, WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup) : "",
                    TaskProcedure = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure,
                    TaskProcedureAction = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedureAction,
                    TaskProcedureActionElement = taskProcedureActionElement.Replace("Volume", "Vol").Replace("SerialNumber", "SN"),
                    CommandType = commandType,
                    CommandId = DecodeCommandID(commandId, message),
                    Message = message,
                    MessageDetails = commandResponseText,
                    SystemInfo = "SW:" + AppGlobals.softwareVersionSemanticFormat
                        + "|" + (AppGlobals.firmwareVersion != "" ? "FW:" + AppGlobals.firmwareVersion + "|" : "")
                        + (AppGlobals.serialNumber != "" ? "SN:" + AppGlobals.serialNumber : "")
                };
                // Reached only when decoding and every context lookup succeeded. Any exception
                // above skips this line, so the catch block sees null.
                commandLogEvent = commandLog;
                // The return still runs the finally block, which is where the record is actually
                // stored.
                return;
            }
            catch (Exception e)
            {
                // Create a problem commandLogEvent
                if (commandLogEvent == null) commandLogEvent = new CommandLogEvent();
                // The error record has no context fields. Each text field gets this marker
                // followed by the original argument, so the raw command can still be found in the
                // log.
                string errorInfo = "EXCEPTION INFO: ";
                // The fresh record's properties are null, and null + string concatenates as an
                // empty string. The result is "EXCEPTION INFO: " followed by the command type.
                commandLogEvent.CommandType = commandLogEvent.CommandType + errorInfo + commandType;
                commandLogEvent.CommandId = commandLogEvent.CommandId + errorInfo + commandId;
                // The exception's full text, including the stack trace, goes after a newline
                // through the {0} placeholder.
                commandLogEvent.Message += string.Format("Exception while creating the Command Log Event. " + errorInfo + "\n{0}", e.ToString());
                commandLogEvent.MessageDetails = commandLogEvent.MessageDetails + errorInfo + messageDetails;
                return;
            }
            finally
            {
                // Runs on both the success and the exception path, so exactly one record is stored
                // per call.
                CommandLogs.AddCommandLogEvent(commandLogEvent);
            }
        }

        ///<summary>
        ///Function to get the command id decription if it is missing.
        ///</summary>
        private string DecodeCommandID(string commandID, string message)
        {
            // No commandId is available, decode it from the message
            if (string.IsNullOrEmpty(commandID))
            {
                // Get the command character from the message
                string firstChar = (message.Split(',').Length > 1) ? message.Split(',')[1] : "";
                // With no id given, the second comma field of the message is treated as the
                // command letter. For example, "x,U,0" gives "U", and a message without a comma
                // gives "", which is not a key.
                try
                {
                    // Return the command description if it exists
                    if (CommandIDs.COMMAND_IDS.ContainsKey(firstChar))
                    {
                        // Keys are case-sensitive, so "U" and "u" are different commands. The
                        // result looks like "U : GETSTATUS", with any underscores in the
                        // description turned into spaces.
                        return (firstChar + " : " + CommandIDs.COMMAND_IDS[firstChar].Replace("_", " "));
                    }
                    else
                    {
                        // An unknown letter yields an empty id rather than an error text. This
                        // differs from the branch where an id was passed in.
                        return "";
                    }
                }
                catch
                {
                    return "";
                }
            }
            else
            {
                string commandDescription;
                try
                {
                    // The indexer throws when the key is absent. An empty or unknown id passed by
                    // the caller therefore lands in the catch below.
                    commandDescription = CommandIDs.COMMAND_IDS[commandID].Replace("_", " ");
                }
                catch
                {
                    commandDescription = "UNRECOGNISED COMMAND.";
                }

                // Always keeps the caller's id in front. For example, "Q" gives "Q : BARCODEONOFF"
                // and "?" gives "? : UNRECOGNISED COMMAND.".
                return commandID + " : " + commandDescription;
            }
        }

        /// <summary>
        /// Function to convert the response into something more readable
        /// </summary>
        /// <param name="commandType"></param>
        /// <param name="message"></param>
        /// <returns></returns>
        private string DecodeMessage(string commandType, string message)
        {
            // Null or empty messages decode to "" for both directions.
            if (string.IsNullOrEmpty(message)) return "";
            // Exceptions thrown by DecodeResponse or DecodeCommand are not caught here. They reach
            // AddCommandLogEvent, which then logs an exception record instead.
            if (commandType == "IN")
                message = DecodeResponse(message);
            else if (commandType == "OUT")
                message = DecodeCommand(message);
            else
                return "";
            return message;
        }

        private string DecodeCommand(string message)
        {
            string[] commandParts = message.Split(',');
            // The switch selects on the first comma field. Only "t" and "L" commands get a
            // readable form; every other command decodes to "".
            switch (message)
            {
                case string msg when msg.Split(',')[0] == "t":
                    // Needs at least three fields. A shorter "t" message throws an index error
                    // back to AddCommandLogEvent.
                    return DecodeFZMove(message);

                case string msg when msg.Split(',')[0] == "L":
                    // This path catches its own errors and returns a message text instead of
                    // throwing.
                    return DecodePlungerPosition(message);
            }
            return "";
        }

        private string DecodeFZMove(string message)
        {
            string commandType = "";
            // Reads only whether the third field has a minus sign. For example, "t,0,-500" gives
            // "FZ COMPRESS" and "t,0,500" gives "FZ EXTEND".
            commandType = (message.Split(',')[2].Contains("-")) ? "FZ COMPRESS" : "FZ EXTEND";
            return commandType;
        }

        private string DecodeResponse(string message)
        {
            string responseText = "";
            string[] responseParts = message.Split(',');
            // The second field repeats the command letter the response answers. Field 2 holds the
            // completion code, looked up in COMPLETION_CODE; an unlisted code throws a key error
            // back to AddCommandLogEvent.
            switch (responseParts[1])
            {
                // A status response needs eight fields. Fields 3 to 7 are single status
                // characters, each decoded against its own table by DecodeBitwiseResponse.
                case "U":
                    responseText += CommandIDs.COMPLETION_CODE[(responseParts[2])] + ", ";
                    responseText += "StateMain:" + DecodeBitwiseResponse(responseParts[3], CommandIDs.EnumGETStatus.STATE_MAIN) + ", ";
                    responseText += "AxisMoving:" + DecodeBitwiseResponse(responseParts[4], CommandIDs.EnumGETStatus.AXIS_MOVING) + ", ";
                    responseText += "FailureFault:" + DecodeBitwiseResponse(responseParts[5], CommandIDs.EnumGETStatus.FAILURE_FAULT) + ", ";
                    responseText += "SensorState:" + DecodeBitwiseResponse(responseParts[6], CommandIDs.EnumGETStatus.SENSOR_STATUS) + ", ";
                    // The last field loses its final character before decoding, so only its first
                    // character is read.
                    responseText += "Spare:" + DecodeBitwiseResponse(responseParts[7].Substring(0, responseParts[7].Length - 1), CommandIDs.EnumGETStatus.SPARE);
                    return responseText;

                // A position response needs ten fields, given as step counts for X, Y, Z, F, G, R
                // and P in that order. Each becomes millimetres rounded to 2 places.
                case "Y":
                    responseText += CommandIDs.COMPLETION_CODE[(responseParts[2])] + ", ";
                    double x = GetMMFromSteps("X", responseParts[3]);
                    double y = GetMMFromSteps("Y", responseParts[4]);
                    double z = GetMMFromSteps("Z", responseParts[5]);
                    double f = GetMMFromSteps("F", responseParts[6]);
                    double g = GetMMFromSteps("G", responseParts[7]);
                    // The gap is F minus G after both are rounded. For example, F "1968.5" and G
                    // "984.25" under the default FG rate of 196.85 give 10 and 5, so FGap is 5.
                    double fgap = f - g;
                    double r = GetMMFromSteps("R", responseParts[8]);
                    double p = GetMMFromSteps("P", responseParts[9]);

                    responseText += $"X:{x}, ";
                    responseText += $"Y:{y}, ";
                    responseText += $"Z:{z}, ";
                    responseText += $"F:{f}, ";
                    responseText += $"G:{g}, ";
                    responseText += $"FGap:{fgap}, ";
                    responseText += $"R:{r}, ";
                    responseText += $"P:{p}";
                    return responseText;

                // For a plunger-move response only the completion code is shown, and any further
                // fields are ignored.
                case "L":
                    responseText += CommandIDs.COMPLETION_CODE[(responseParts[2])];
                    return responseText;
            }
            // Any other response letter yields an empty string.
            return responseText;
        }

        private string DecodePlungerPosition(string message)
        {
            try
            {
                if (string.IsNullOrEmpty(message))
                    return "";

                string[] commandParts = message.Split(',');

                // Covers messages like "L" or "L,0" before any field index is used. The returned
                // text ends up in the log as the decoded text.
                if (commandParts.Length < 4)
                    return $"Error: Invalid message format. Expected at least 4 components, got {commandParts.Length}";

                // Format: L,mode,targetMM,speed[,plungerMode,aspIncDist,dispDist,dispSpeed]
                string result = "";
                string target = "";
                string speed = "";
                string mode = "";
                string aspIncDist = "";
                string dispDist = "";
                string dispSpeed = "";

                // Decode mode (0 = ABSOLUTE, 1 = RELATIVE)
                // After the L command and mode, we have targetMM and speedEu
                if (commandParts[1] == "0") // ABSOLUTE movement mode It's a steps when aspirate and dispense, while it's mm when other move.
                {
                    // In absolute mode the third field is a plunger step count, converted with the
                    // P rate. For example, "1000" under the default 196.85 steps/mm becomes
                    // "5.08".
                    target = GetMMFromSteps("P", commandParts[2]).ToString();
                }
                else if (commandParts[1] == "1") // RELATIVE movement mode - It's a distance(mm) for aspirate, dispense and other relative move. 
                {
                    // In relative mode the value is copied as written, with no conversion or
                    // number check.
                    target = commandParts[2];
                }
                else
                {
                    // A mode other than "0" or "1" is still logged, with this text in place of the
                    // target.
                    target = "Unknown mode";
                }

                // Decode speed (-1000 means use previous plunger speed)
                if (commandParts[3] != "-1000")
                {
                    speed = commandParts[3];
                }
                else
                {
                    // The -1000 sentinel is replaced with this text, and " mm/s" is still appended
                    // after it in the result.
                    speed = "Previous P Speed";
                }

                // Check if this command contains plunger mode parameters
                // Format: L,target,speed,plungerMode,aspIncDist,dispDist,dispSpeed
                if (commandParts.Length == 8) // Full command(headers included) with mode 0&1: L,0/1,mm/steps,750,0,-1,3,10,20
                {
                    // Decode plunger mode
                    if (commandParts[4] == "0") // Mode Normal or Mode Pecking.
                    {
                        // Only the exact eight-field form reaches here. Field 4 picks the plunger
                        // mode, and fields 5 to 7 are copied without checks.
                        mode = "NORMAL";
                    }
                    else if (commandParts[4] == "1")
                    {
                        mode = "PECKING";
                    }
                    else if (commandParts[4] == "-1000")
                    {
                        // An empty mode leaves "plungerMode: " with nothing after it in the
                        // output.
                        mode = ""; // Don't save mode of the latest command.
                    }
                    else
                    {
                        mode = "UNKNOWN";
                    }

                    aspIncDist = commandParts[5];
                    dispDist = commandParts[6];
                    dispSpeed = commandParts[7];

                    // For example, "L,0,1000,-1000,1,3,10,20" gives "P: 5.08, Previous P Speed
                    // mm/s, plungerMode: PECKING, aspIncDist: 3, dispDist: 10, dispSpeed: 20".
                    result = "P: " + target + ", " + speed + " mm/s" +
                            ", plungerMode: " + mode +
                            ", aspIncDist: " + aspIncDist +
                            ", dispDist: " + dispDist +
                            ", dispSpeed: " + dispSpeed;
                }
                else if (commandParts.Length == 4) // without header and moved to specified position. (e.q if not aspirate or dispense.)
                {
                    // For example, "L,1,2.5,750" gives "P: 2.5, 750 mm/s".
                    result = "P: " + target + ", " + speed + " mm/s";
                }
                else
                {
                    // Messages with five, six, seven or more than eight fields get this text.
                    result = "Error decoding plunger data";
                }

                return result;
            }
            catch (Exception)
            {
                // Catches, for example, a non-numeric step count in absolute mode that float.Parse
                // rejects.
                return "Error decoding plunger data";
            }
        }

        /// <summary>
        /// Function to decode a response that uses bit masked values
        /// </summary>
        /// <param name="responseCharacter"></param>
        /// <param name="status"></param>
        /// <returns></returns>
        private string DecodeBitwiseResponse(string responseCharacter, CommandIDs.EnumGETStatus status)
        {
            // Turns one status character into a bracketed list of names. Exact-match kinds give a
            // single name, while bit-mask kinds list the name of every set bit up to statusMask
            // bits.
            List<string> statusMessagesList = new List<string>();
            int statusMask = 0;
            // This character's code is subtracted from the received character to get the numeric
            // value.
            char nonBinaryStatusShift = '0';
            bool exactMatchedResponse = false;
            Dictionary<string, string> statusDictionary = null;
            // An enum value not handled below leaves the dictionary null, and the result is then
            // "[]".
            switch (status)
            {
                case CommandIDs.EnumGETStatus.STATE_MAIN:
                    exactMatchedResponse = true;
                    nonBinaryStatusShift = '0';
                    statusDictionary = CommandIDs.STATE_MAIN;
                    break;

                case CommandIDs.EnumGETStatus.AXIS_MOVING:
                    // Seven bits cover the table keys 1, 2, 4 … 64. The "0" entry is never looked
                    // up in mask mode, so a zero value gives "[]" rather than "[NONE]".
                    statusMask = 7;
                    nonBinaryStatusShift = '0';
                    statusDictionary = CommandIDs.AXIS_MOVING;
                    break;

                case CommandIDs.EnumGETStatus.FAILURE_FAULT:
                    exactMatchedResponse = true;
                    nonBinaryStatusShift = '0';
                    statusDictionary = CommandIDs.FAILURE_FAULT;
                    break;

                case CommandIDs.EnumGETStatus.SENSOR_STATUS:
                    statusMask = 7;
                    nonBinaryStatusShift = '0';
                    statusDictionary = CommandIDs.SENSOR_STATUS;
                    break;

                case CommandIDs.EnumGETStatus.SPARE:
                    // The offset '@' makes 'A' equal 1. Six bits cover the table keys 1 to 32.
                    statusMask = 6;
                    nonBinaryStatusShift = '@';
                    statusDictionary = CommandIDs.SPARE;
                    break;
            }

            if (statusDictionary != null)
            {
                // Only the first character is read. Byte arithmetic wraps in the default unchecked
                // context, so '/' minus '0' becomes 255, which matches no key. An empty string
                // throws here.
                byte statusByte = (byte)(Convert.ToByte(responseCharacter[0]) - Convert.ToByte(nonBinaryStatusShift));
                if (!exactMatchedResponse)
                {
                    // For example, AXIS_MOVING with '5' gives 5, so bits 1 and 4 are set and the
                    // result is "[X,Z]". SPARE with 'C' gives 3, which is "[SPARE,SPARE]".
                    for (int curStatusBit = 0; curStatusBit < statusMask; curStatusBit++)
                    {
                        int curStatusMask = 1 << curStatusBit;
                        if ((statusByte & curStatusMask) != 0)
                        {
                            try
                            {
                                // A set bit without a table entry is skipped silently.
                                statusMessagesList.Add(statusDictionary[(curStatusMask).ToString()]);
                            }
                            catch { }
                        }
                    }
                }
                else
                {
                    try
                    {
                        // For example, STATE_MAIN with '2' gives "[BUSY]", and ':' gives 10, which
                        // is "[MOVE P STEPS]". Values not in the table give "[XXX]".
                        statusMessagesList.Add(statusDictionary[statusByte.ToString()]);
                    }
                    catch
                    {
                        statusMessagesList.Add("XXX");
                    }
                }
            }

            return "[" + string.Join(",", statusMessagesList) + "]";
        }

        /// <summary>
        /// Function to retrieve the number of steps/mm for an axis
        /// </summary>
        /// <param name="axis">Axis to retrieve the steps</param>
        /// <returns>The number of steps/mm</returns>
        private float GetStepsPerMM(string axis)
        {
            // Returns the configured rate when full-turn steps, microsteps and pitch are all above
            // zero for the axis. Otherwise it uses the fixed default for that axis.
            float fStepsPerMM = 0;
            // The axis name is upper-cased, so "p" is treated as "P".
            switch (axis.ToUpper())
            {
                case "X":
                    if (DriveSystemValues.FullTurnSteps > 0 && DriveSystemValues.UStepsX > 0 && DriveSystemValues.MotPitchX > 0)
                    {
                        // Full-turn steps times microsteps divided by pitch. For example, 200 × 8
                        // / 40 gives 40 steps per mm.
                        fStepsPerMM = DriveSystemValues.FullTurnSteps * DriveSystemValues.UStepsX / DriveSystemValues.MotPitchX;
                    }
                    else
                    {
                        fStepsPerMM = DriveSystemValues.DEEFAULT_STEPS_PER_MM["X"];
                    }
                    break;

                case "Y":
                    if (DriveSystemValues.FullTurnSteps > 0 && DriveSystemValues.UStepsY > 0 && DriveSystemValues.MotPitchY > 0)
                    {
                        fStepsPerMM = DriveSystemValues.FullTurnSteps * DriveSystemValues.UStepsY / DriveSystemValues.MotPitchY;
                    }
                    else
                    {
                        fStepsPerMM = DriveSystemValues.DEEFAULT_STEPS_PER_MM["Y"];
                    }
                    break;

                case "Z":
                    if (DriveSystemValues.FullTurnSteps > 0 && DriveSystemValues.UStepsZ > 0 && DriveSystemValues.MotPitchZ > 0)
                    {
                        fStepsPerMM = DriveSystemValues.FullTurnSteps * DriveSystemValues.UStepsZ / DriveSystemValues.MotPitchZ;
                    }
                    else
                    {
                        fStepsPerMM = DriveSystemValues.DEEFAULT_STEPS_PER_MM["Z"];
                    }
                    break;

                case "F":
                // F and G share one microstep value, one pitch and the "FG" default.
                case "G":
                    if (DriveSystemValues.FullTurnSteps > 0 && DriveSystemValues.UStepsFG > 0 && DriveSystemValues.MotPitchFG > 0)
                    {
                        fStepsPerMM = DriveSystemValues.FullTurnSteps * DriveSystemValues.UStepsFG / DriveSystemValues.MotPitchFG;
                    }
                    else
                    {
                        fStepsPerMM = DriveSystemValues.DEEFAULT_STEPS_PER_MM["FG"];
                    }
                    break;

                case "R":
                    if (DriveSystemValues.FullTurnSteps > 0 && DriveSystemValues.UStepsR > 0 && DriveSystemValues.MotPitchR > 0)
                    {
                        fStepsPerMM = DriveSystemValues.FullTurnSteps * DriveSystemValues.UStepsR / DriveSystemValues.MotPitchR;
                    }
                    else
                    {
                        fStepsPerMM = DriveSystemValues.DEEFAULT_STEPS_PER_MM["R"];
                    }
                    break;

                case "P":
                    if (DriveSystemValues.FullTurnSteps > 0 && DriveSystemValues.UStepsP > 0 && DriveSystemValues.MotPitchP > 0)
                    {
                        fStepsPerMM = DriveSystemValues.FullTurnSteps * DriveSystemValues.UStepsP / DriveSystemValues.MotPitchP;
                    }
                    else
                    {
                        fStepsPerMM = DriveSystemValues.DEEFAULT_STEPS_PER_MM["P"];
                    }
                    break;

                default:
                    // An unknown axis returns -1. In GetMMFromSteps that only flips the sign of
                    // the step count, because there is no check for it there.
                    return -1;
            }
            return fStepsPerMM;
        }

        /// <summary>
        /// Function to convert steps into mm
        /// </summary>
        /// <param name="axis">Axis being converted</param>
        /// <param name="steps">Number of steps</param>
        /// <returns>MM</returns>
        private double GetMMFromSteps(string axis, string steps)
        {
            float stepsPerMM = GetStepsPerMM(axis);
            // Divides the steps by the rate and rounds to 2 decimals. For example, "1000" on P
            // with 196.85 steps/mm gives 5.08. float.Parse uses the current culture and throws on
            // non-numeric text.
            return Math.Round((Double)(float.Parse(steps) / stepsPerMM), 2);
        }

        /// <summary>
        /// Static, so every CommandLogsService instance shares one writer lock.
        /// </summary>
        private static readonly object _lockObject = new object();

        /// <summary>
        /// Function to write out to the csv file and remove any existing command logs
        /// </summary>
        /// <param name="testing">
        /// The testing param prevents writing to the debug folder when running unit tests where logs get 
        /// written outside of using the Wf Runtime Data class.
        /// </param>
        public void WriteToCommandLogsCSVFile(bool testing = false)
        {
            // Serialises writers across all instances, so a batch of events is not written twice
            // and two writers never append to the file at once.
            lock (_lockObject)
            {
                // An IOException returns before the removal step, so the copied events are not
                // removed. Any other exception is rethrown.
                try
                {
                    // Get the list of events
                    List<CommandLogEvent> events = CommandLogs.GetCommandLogEventsCopy();

                    // Exit if no events
                    if (events.Count < 1) return;

                    // The file name carries only the date, so all writes on one day append to a
                    // single file.
                    string formattedDateFile = DateTime.Now.Date.ToString("yyyy_MMM_dd");
                    string commandLogFile;

                    // The test path is fixed and created if missing, so tests do not depend on the
                    // debug folder.
                    if (testing)
                    {
                        //For unit testing, redirect to a different test folder
                        var testFolder = @"C:\daltaRa\daltaRaGUI\UnitTestProject\TestData\";
                        var testFilename = "test_CommandLogs__.csv";

                        if (!Directory.Exists(testFolder))
                        {
                            Directory.CreateDirectory(testFolder);
                        }
                        commandLogFile = Path.Combine(testFolder, testFilename);

                    }
                    else
                    {
                        commandLogFile = Path.Combine(daltaRaSpecialFolders.DebugFolder, "CommandLogs_" + formattedDateFile + ".csv");

                    }

                    // Despite its name, this is true only when the day's file does not yet exist.
                    // It decides both whether a header row is written and whether old files get
                    // zipped.
                    bool append = !File.Exists(commandLogFile);

                    // Writing a header only for a new file keeps a single header row at the top of
                    // each daily file.
                    CsvHelper.Configuration.Configuration config = new CsvHelper.Configuration.Configuration()
                    {
                        HasHeaderRecord = append,
                    };

                    // if the file is new zip the old log files
                    if (append) ZipOpOldCommandLogFilesThread();

                    // A new file has already started the zip thread, which runs alongside this
                    // write. That thread skips files containing today's date, so this file is not
                    // touched. The true argument appends to an existing file.
                    using (StreamWriter streamWriter = new StreamWriter(commandLogFile, true))
                    {
                        using (CsvHelper.CsvWriter csvWriter = new CsvHelper.CsvWriter(streamWriter, config))
                        {
                            // CsvHelper writes one row per event, with one column per public
                            // property of CommandLogEvent.
                            csvWriter.WriteRecords(events);
                            if (CommonSettings.Write_To_Console)
                            {
                                Console.WriteLine("Write " + events.Count.ToString() + " CommandLogEvents");
                            }
                        }
                    }

                    // finished writing remove events
                    CommandLogs.RemoveWrittenCommandLogEvents(events);

                }
                catch (IOException)
                {
                    // Caught a file in use exception - assume the API needs to check
                    // daltara for log entries. Just return and catch on next call.
                    return;
                }
                catch (Exception)
                {
                    throw;
                }
            }
        }

        /// <summary>
        /// Set to false when a zip run starts and to true only when the loop finishes. An exception
        /// in between leaves it false.
        /// </summary>
        public static bool CompressingCommandLogsThreadCompleted = false;

        public static void ZipOpOldCommandLogFilesThread()
        {
            // Returns as soon as the thread is started, so the caller does not wait for the
            // compression.
            ThreadStart compressFilesRef = new ThreadStart(ZipUpOldCommandLogFiles);
            Thread compressFilesThread = CommonMethods.CreateThread(compressFilesRef, "CompressCommandLogs", true, ThreadPriority.Normal, true);
            compressFilesThread.Start();
        }

        /// <summary>
        /// Separate from the writer lock, so zipping and writing never block each other.
        /// Overlapping zip threads run one at a time.
        /// </summary>
        private static readonly object _zipCommandLogFilesLockObject = new object();
        public static void ZipUpOldCommandLogFiles()
        {
            // Cleared before the lock is taken, so a second thread waiting for the lock still
            // reports the work as unfinished.
            CompressingCommandLogsThreadCompleted = false;
            lock (_zipCommandLogFilesLockObject)
            {
                var prefix = "CommandLogs_";
                var ext = "csv";
                var formattedDateFile = DateTime.Now.Date.ToString("yyyy_MMM_dd");
                var directory = daltaRaSpecialFolders.DebugFolder;


                // Matches every "CommandLogs_*.csv" file in the debug folder, including files from
                // earlier runs.
                foreach (var fileName in Directory.GetFiles(directory, $"{prefix}*.{ext}"))
                {
                    // Skips any file whose path contains today's date text, so the file being
                    // written today stays a plain CSV.
                    if (!fileName.Contains(formattedDateFile))
                    {
                        var baseFileName = Path.GetFileNameWithoutExtension(fileName);

                        // The zip sits next to the CSV and has the same base name.
                        var zipFileName = Path.Combine(directory, $"{baseFileName}.zip");

                        var bkFolder = Path.Combine(directory, "Backups");
                        // The backup name adds the current time with a 12-hour clock, which keeps
                        // earlier zips of the same base name from being overwritten.
                        var bkFileName = Path.Combine(bkFolder, $"{baseFileName}" + "__BackupDate_" + $"{DateTime.Now.ToString("dd_MM_yyyy__hh_mm_ss")}.zip");

                        using (ZipFile zip = new ZipFile())
                        {
                            // An existing zip with this name is moved into Backups first, so Save
                            // below writes a fresh archive holding only the current CSV.
                            if (File.Exists(zipFileName))
                            {
                                // Create a folder Backup in  the directory
                                if (!Directory.Exists(bkFolder))
                                {
                                    Directory.CreateDirectory(bkFolder);
                                }
                                // Move and rename the original file in zip to backup folder
                                File.Move(zipFileName, bkFileName);
                            }
                            // The empty folder path puts the CSV at the archive root, with no
                            // folder from its original location.
                            zip.AddFile(fileName, "");
                            zip.Save(zipFileName);

                            try
                            {
                                // A read-only flag is cleared so that File.Delete can remove the
                                // file once it has been zipped.
                                FileInfo fileToRemoveInfo = new FileInfo(fileName);
                                if (fileToRemoveInfo.IsReadOnly)
                                {
                                    fileToRemoveInfo.IsReadOnly = false;
                                }
                                File.Delete(fileName);
                            }
                            catch (Exception ex)
                            {
                                // When deletion fails, the zip is already saved and the CSV stays.
                                // A later run zips it again and moves the earlier zip to Backups.
                                Console.WriteLine("File Not Deleted Exception: " + ex.Message);
                                continue;
                            }

                        }
                    }
                }
            }
            // Reached only when every file was handled without an uncaught exception.
            CompressingCommandLogsThreadCompleted = true;

        }
    }

    ///<summary>Command IDs with descriptions alphabetically ordered</summary>
    public class CommandIDs
    {
        /// <summary>
        /// All members are static lookup tables, so an instance carries no data.
        /// </summary>
        public CommandIDs()
        {
        }

        /// <summary>
        /// Maps a single command letter to its description. Both upper- and lower-case letters are
        /// keys, 52 entries in all, and the keys are case-sensitive.
        /// </summary>
        public static readonly Dictionary<string, string> COMMAND_IDS = new Dictionary<string, string> {

                {"A", "INITIALISE MAIN"},
                {"B", "INITIALISE PDRIVE"},
                {"C", "ABORT"},
                {"D", "SET MOTOR POT"},
                {"E", "RGB"},
                {"F", "MOVE ALL"},
                {"G", "SET ALL SPEEDS"},
                {"H", "POSITION MODE "},
                {"I", "P MOTOR OFF TIME"},
                {"J", "SERVICE DEBUG"},
                {"K", "MOVE Z"},
                {"L", "MOVE P"},
                {"M", "ACCESSORY COMM"},
                {"N", "SOFT RESET"},
                {"O", "PLUNGERHOMESTEPS"},
                {"P", "SPARE P"},
                {"Q", "BARCODEONOFF"},
                {"R", "MOTORENABLE"},
                {"S", "GETMEMORYDATA"},
                {"T", "GETHARDWARE"},
                {"U", "GETSTATUS"},
                {"V", "LAST MOVE CMD"},
                {"W", "READWRITEEEPROM"},
                {"X", "HALT STATUS"},
                {"Y", "GETPOSITION"},
                {"Z", "SETHARDWARE"},
                {"a", "CLEARCURRENTFAULT"},
                {"b", "BEEP"},
                {"c", "AUX COMMS"},
                {"d", "SPARE LOWER D"},
                {"e", "PLUNGER ACTION"},
                {"f", "WRITECALIBRATION"},
                {"g", "READCALIBRATION"},
                {"h", "PUMP"},
                {"i", "FOOT MODE"},
                {"j", "XCHANGESOLENOID"},
                {"k", "FAULTCHECKING"},
                {"l", "SHUTDOWN"},
                {"m", "UNPARK"},
                {"n", "READWRITEBARCODE"},
                {"o", "TIMED SWITCH"},
                {"p", "TIMED PUMP"},
                {"q", "GETDATA"},
                {"r", "SECRETSQUIRREL"},
                {"s", "TUBEHEIGHTDETECT"},
                {"t", "MOVE FZ"},
                {"u", "CHECKTUBE"},
                {"v", "READWRITERFID"},
                {"w", "DOWNLOADMODE"},
                {"x", "WAIT FOR DONE"},
                {"y", "SIMULATE"},
                {"z", "FLOW RATE FIXED"}};


        /// <summary>
        /// Keyed by the digit in field 2 of a response. Codes "0" to "8" follow the same order as
        /// the first nine members of CompletionCode.
        /// </summary>
        public static readonly Dictionary<string, string> COMPLETION_CODE = new Dictionary<string, string> {

                {"0", "SUCCESS"},
                {"1", "INVALID COMMAND"},
                {"2", "INVALID STATE"},
                {"3", "RANGE ERROR"},
                {"4", "Y NEGATIVE ERROR"},
                {"5", "COMMS SYNC"},
                {"6", "TIMEOUT"},
                {"7", "EEPROM FAILURE"},
                {"8", "ACCESSORY NOT READY"}};

        /// <summary>
        /// Read in exact-match mode. Values above 9 arrive as the characters that follow '9' in
        /// ASCII, since decoding subtracts '0'.
        /// </summary>
        public static readonly Dictionary<string, string> STATE_MAIN = new Dictionary<string, string> {

                {"0", "UNINITIALISED"},
                {"1", "IDLE"},
                {"2", "BUSY"},
                {"3", "PARTIAL INIT"},
                {"4", "FAULT"},
                {"5", "INITIALISE" },
                {"6", "SPARE 6"},
                {"7", "MOVE X STEPS"},
                {"8", "MOVE Y STEPS"},
                {"9", "MOVE Z STEPS"},
                {"10", "MOVE P STEPS"},
                {"11", "MOVE F STEPS"},
                {"12", "ROTATE FOOT STEPS"},
                {"13", "MOVE XY STEPS"},
                {"14", "MOVE ALL STEPS"},
                {"15", "MOVE FZ STEPS"},
                {"16", "MOVE PZ STEPS"},
                {"17", "PLUNGER HOME"},
                {"18", "SPARE 18"},
                {"19", "SPARE 19"},
                {"20", "ABORT"},
                {"21", "TUBE HEIGHT DETECT"},
                {"22", "UNPARK"},
                {"23", "PLUNGER PRIME"},
                {"24", "PRIME DISP"},
        };


        /// <summary>
        /// Also read in exact-match mode. A value with no entry shows as "[XXX]" in the log.
        /// </summary>
        public static readonly Dictionary<string, string> FAILURE_FAULT = new Dictionary<string, string> {

                {"0", "NONE"},
                {"1", "STEPLOSS X"},
                {"2", "STEPLOSS Y"},
                {"3", "STEPLOSS Z"},
                {"4", "BUMPER"},
                {"5", "STEPLOSS P"},
                {"6", "STEPLOSS F"},
                {"7", "STEPLOSS G"},
                {"8", "STEPLOSS R"},
                {"9", "FAIL CALIBRATION READ"},
                {"10", "HALT"},
                {"11", "FAIL EEPROM READ"},
                {"12", "RANDOM ERROR"},
                {"13", "INIT FAILURE"},
                {"14", "INIT TOUCH FAIL"}};

        /// <summary>
        /// Keys are single-bit values, so a character whose value has several bits set lists
        /// several axes.
        /// </summary>
        public static readonly Dictionary<string, string> AXIS_MOVING = new Dictionary<string, string> {

                {"0", "NONE"},
                {"1", "X"},
                {"2", "Y"},
                {"4", "Z"},
                {"8", "F"},
                {"16", "G"},
                {"32", "R"},
                {"64", "P"}};

        /// <summary>
        /// Decoded bit by bit like AXIS_MOVING, so several sensors can be listed at once.
        /// </summary>
        public static readonly Dictionary<string, string> SENSOR_STATUS = new Dictionary<string, string> {

                {"0", "NONE"},
                {"1", "IR SENSOR TRIGGERED"},
                {"2", "BUMPER TRIGGERED"},
                {"4", "VIAL DETECTED"},
                {"8", "MAINS POWER ON"},
                {"16", "HED (TOOL) SENSOR"},
                {"32", "ADJUST AXIS SPEED"},
                {"64", "BATTERY LOW"}};

        /// <summary>
        /// Keys cover the six bits the SPARE mask tests. The character is offset from '@' rather
        /// than '0'.
        /// </summary>
        public static readonly Dictionary<string, string> SPARE = new Dictionary<string, string> {

                {"0", "SPARE"},
                {"1", "SPARE"},
                {"2", "SPARE"},
                {"4", "SPARE"},
                {"8", "SPARE"},
                {"16", "SPARE"},
                {"32", "SPARE"}};


        /// <summary>Values being read are between defined ASCII character values. </summary>
        public enum EnumGETStatus
        {
            /// <summary>
            /// Picks the table, the mask width and the character offset in DecodeBitwiseResponse.
            /// </summary>
            STATE_MAIN, AXIS_MOVING, FAILURE_FAULT, SENSOR_STATUS, SPARE
        }

    }

    /// <summary>
    /// Static settings shared by the whole process and read on every step-to-millimetre conversion.
    /// Each value must be above zero before GetStepsPerMM will use it.
    /// </summary>
    public static class DriveSystemValues
    {

        /// <summary>
        /// Shared by all axes, so leaving it unset makes every axis fall back to its default rate.
        /// </summary>
        public static float FullTurnSteps
        {
            get
            {
                return m_FullTurnSteps;
            }
            set
            {
                m_FullTurnSteps = value;
            }
        }

        public static float UStepsX
        {
            get
            {
                return m_UstepsX;
            }
            set
            {
                m_UstepsX = value;
            }
        }

        public static float UStepsY
        {
            get
            {
                return m_UstepsY;
            }
            set
            {
                m_UstepsY = value;
            }
        }
        public static float UStepsZ
        {
            get
            {
                return m_UstepsZ;
            }
            set
            {
                m_UstepsZ = value;
            }
        }
        /// <summary>
        /// F and G read this single value, and GetStepsPerMM has no separate setting for either
        /// one.
        /// </summary>
        public static float UStepsFG
        {
            get
            {
                return m_UstepsFG;
            }
            set
            {
                m_UstepsFG = value;
            }
        }
        public static float UStepsR
        {
            get
            {
                return m_UstepsR;
            }
            set
            {
                m_UstepsR = value;
            }
        }
        public static float UStepsP
        {
            get
            {
                return m_UstepsP;
            }
            set
            {
                m_UstepsP = value;
            }
        }
        public static float MotPitchX
        {
            get
            {
                return m_MotPitchX;
            }
            set
            {
                m_MotPitchX = value;
            }
        }
        public static float MotPitchY
        {
            get
            {
                return m_MotPitchY;
            }
            set
            {
                m_MotPitchY = value;
            }
        }
        public static float MotPitchZ
        {
            get
            {
                return m_MotPitchZ;
            }
            set
            {
                m_MotPitchZ = value;
            }
        }
        public static float MotPitchFG
        {
            get
            {
                return m_MotPitchFG;
            }
            set
            {
                m_MotPitchFG = value;
            }
        }
        public static float MotPitchR
        {
            get
            {
                return m_MotPitchR;
            }
            set
            {
                m_MotPitchR = value;
            }
        }
        public static float MotPitchP
        {
            get
            {
                return m_MotPitchP;
            }
            set
            {
                m_MotPitchP = value;
            }
        }

        // Steps per revolution in configuration
        private static float m_UstepsX = -1;
        /// <summary>
        /// All per-axis values start at -1, which fails the above-zero test. Until they are set,
        /// every axis uses DEEFAULT_STEPS_PER_MM.
        /// </summary>
        private static float m_UstepsY = -1;
        private static float m_UstepsZ = -1;
        private static float m_UstepsFG = -1;
        private static float m_UstepsR = -1;
        private static float m_UstepsP = -1;

        // Mot pitch in configuration
        private static float m_MotPitchX = -1;
        private static float m_MotPitchY = -1;
        private static float m_MotPitchZ = -1;
        private static float m_MotPitchFG = -1;
        private static float m_MotPitchR = -1;
        private static float m_MotPitchP = -1;

        // Mot full turn is defined in daltaRa.exe actually. For easier use in some functions it needs to be here. It is NOT
        // read back from the instrument. The value are indpendent from settings
        public static float m_FullTurnSteps = -1;

        // Drive system values to use if fullturn and ustep or mopitch settings not set
        public static readonly Dictionary<string, float> DEEFAULT_STEPS_PER_MM = new Dictionary<string, float> {

            {"X", 33.333f},
            {"Y", 52.4934f},
            {"Z", 196.85f},
            {"FG", 196.85f},
            {"R", 56.2963f},
            {"P", 196.85f}
        };
    }

    /// <summary>
    /// One CSV row per logged command or response. Changing a property name changes the header text
    /// of newly created files, while existing files keep their old header.
    /// </summary>
    public class CommandLogEvent
    {
        public CommandLogEvent()
        {
        }

        /// <summary>
        /// Stored as preformatted text, so the CSV shows exactly the string built in
        /// AddCommandLogEvent.
        /// </summary>
        public string TimeStamp { get; set; }
        public string Workflow { get; set; }
        public string WorkflowStatus { get; set; }
        /// <summary>
        /// Copied straight from the workflow run data.
        /// </summary>
        public int TaskGroupIndex { get; set; }
        public string Task { get; set; }
        public string TaskProcedure { get; set; }
        public string TaskProcedureAction { get; set; }
        public string TaskProcedureActionElement { get; set; }
        public string CommandType { get; set; }
        public string CommandId { get; set; }
        public string Message { get; set; }
        public string MessageDetails { get; set; }
        public string SystemInfo { get; set; }
    }
}

namespace daltaRa.Common
{
    /// <summary>
    /// Standardise constants across pages
    /// </summary>
    public static class AutoConstants
    {
        public const string AUTO = "AUTO";
        /// <summary>
        /// Both begin with the AUTO text, so a prefix test against AUTO also matches these two.
        /// </summary>
        public const string AUTO_LOW = "AUTO LOW";
        public const string AUTO_HIGH = "AUTO HIGH";
    }


    /// <summary>
    /// SUCCESS, FAILED and RECALIBRATE are 0 to 2, and CommsError and FileError follow as 3 and 4.
    /// The aliases reuse earlier values, so Enum.ToString on a shared value may print any of its
    /// names.
    /// </summary>
    public enum CalibLoad
    {
        /// <summary>Calibration has loaded successfully</summary>
        SUCCESS,
        // <summary>Failed to read calibration data from eeprom</summary>
        FAILED,
        // <summary>Calibration read back succesfully but indicates a recalibration</summary>
        RECALIBRATE,
        // Names the callers use
        CommsError,
        FileError,
        /// <summary>
        /// Equal to FAILED, so a comparison with FAILED also matches this name and Fault.
        /// </summary>
        ERR_LOAD_NOT_OK = FAILED,
        Good = SUCCESS,
        STATE_OK = SUCCESS,
        Fault = FAILED,
        LOADED = SUCCESS,
        OK = SUCCESS
    }

    /// <summary>
    /// The first nine members, 0 to 8, line up with COMPLETION_CODE in the same order. The values
    /// after them are set explicitly in groups.
    /// </summary>
    public enum CompletionCode
    {
        // Response codes from the instrument serial commands
        SUCCESS,
        INVALID_COMMAND,
        INVALID_STATE,
        RANGE_ERROR,
        NEGATIVE_Y_ERROR,
        COMMS_SYNC,
        TIMED_OUT,
        EPROM_FAILURE,
        ACCESSORY_NOT_READY,

        // json responses unique to daltaRa with codes after instrument response codes
        SOM_ERROR = 10,
        EOM_ERROR = 11,
        FAILED = 12,
        NULL = 13,
        PLUNGERFAULT = 14,
        NOBUMP = 15,
        RSTOPPED = 16,

        /// <summary>
        /// Sits between the explicit groups, at 99.
        /// </summary>
        UNDEFINED = 99,

        // daltaRa Connected Command responses
        SAMPLER_ERROR = 100,    // Accessory error
        /// <summary>
        /// Values from 100 onward count up one by one, so inserting a name in that run shifts every
        /// later code.
        /// </summary>
        CANCELLED = 101,
        NO_ACTIVE_TOOL = 102,
        NOT_IMPLEMENTED = 103,
        RESPONSE_LENGTH = 104,
        WAIT_TIMEOUT = 105,
        EMPTY_RESPONSE = 106,
        NO_ACTIVE_RACK = 107,
        INSUFFICIENT_REAGENT = 108,
        INSUFFICIENT_INPUT = 109,
        INSUFFICIENT_OUTPUT = 110,
        WASH_REQUIRED = 111,
        VALIDATION_ERROR = 112,
        NO_ACTIVE_SUBTOOL = 113,
        UNEXPECTED_RESPONSE = 114,
        TOUCH_OFF_PROBE_FAILED = 200,
        /// <summary>
        /// ABORT follows with 251, and each later name without an initializer adds one. Adding or
        /// reordering names in that run changes their numbers.
        /// </summary>
        ACCESSORY_ACTIVE = 250,
        // Names the callers use
        ABORT,
        ANALYZER_FRAMING_ERROR,
        AXIS_STOP_COMMAND,
        COMMS_MAG_Unexpected_Reply,
        Default,
        Dispenser_BufferMT,
        Dispenser_Error,
        Dispenser_Failed_To_Respond,
        EIMStatusNotReady,
        Empty_DeckGroup,
        ERR_COMMAND_ARGUMENT,
        ERR_SYSTEM_UNKNOWN_ERROR,
        ERR_TOOL_ERROR,
        Error_BadProcedureCall,
        Error_Hardware_System_Init,
        Error_OutputWaste,
        ERROR_SORT_FAIL,
        Error_SystemError_Severe,
        Error_ToolManipFailed,
        Error_ToolMisconfiguration,
        FAULT_DETECTED,
        FilterNotPickedUpSuccessfully,
        GenericFailure,
        Goto_TubeIndex,
        HardwareError,
        ID_Barcode_Mismatch,
        ID_No_Record_Found,
        INSTRUMENT_COM_ERROR,
        INTERNAL_ERROR,
        INVALID_AUX_RESPONSE,
        INVALID_COMMAND_OPTION,
        INVALID_STATUS,
        MAG_Error,
        MAG_Not_In_Correct_Mode,
        MISSING_TUBE,
        ModuleNotResponding,
        MOVE_EXTRACT_FAILED,
        MTP_SPE_ERROR_NEEDLE_NOT_FOUND,
        NeedleTouchOffFailed,
        NotOK,
        PlungerSkipSteps,
        ReachingMaxLimit,
        Res_3,
        ReturnWarning,
        ROBOT_WAS_OFF_DECK,
        SENSORS_ARE_TOUCHING,
        SMConnectPortNotAvailable,
        ToolConnectMispositionedOnMachine,
        ToolPrimingMandatory,
        ToolPrimingNotRequired,
        TUBE_HEIGHT_ERROR,
        TUBE_NOT_DETECTED,
        UNKNOWN,
        UnknownFault,
        Warning_DeviceNotSelected,
        /// <summary>
        /// A separate value from TIMED_OUT (6), even though OPERATION_TIMED_OUT below is an alias
        /// of TIMED_OUT.
        /// </summary>
        TIMEOUT,
        NeedleTouchDetected,
        Aborted = ABORT,
        CANCEL_COMMAND = CANCELLED,
        CC_ERR_INVALID_CMD = INVALID_COMMAND,
        CMD_SUCCESS = SUCCESS,
        COMMAND_FAILED = FAILED,
        Good = SUCCESS,
        ID_Successful = SUCCESS,
        NO_ERROR = SUCCESS,
        NoError = SUCCESS,
        Normal = SUCCESS,
        OK = SUCCESS,
        /// <summary>
        /// Equals TIMED_OUT, while TIMEOUT does not, so these two names compare unequal.
        /// </summary>
        OPERATION_TIMED_OUT = TIMED_OUT,
        Succeed = SUCCESS,
        Success = SUCCESS,
        VALIDATED = SUCCESS
    }

    /// <summary>
    /// File names only, with no folder. Each must be combined with a directory before use as a
    /// path.
    /// </summary>
    public static class DatabaseFileNames
    {
        public const string DALTARA = "daltaRa.sdf";
        public const string AUDIT_TRAILS = "daltaRaAuditTrails.sdf";
        public const string WORKFLOW_RUN = "WFRunDataBase.sdf";
    }

    /// <summary>
    /// Spread out disused deck groups.
    /// </summary>
    public static class DeckGroups
    {
        /// <summary>
        /// End is 2, a value of its own, and not an alias of AtEnd.
        /// </summary>
        public enum ObjPos
        {
            AtEnd,
            PastEnd,
            // Names the callers use
            End
        };
        /// <summary>
        /// EjectSuccessful and Unchecked take 2 and 3, so each differs from Yes and No.
        /// </summary>
        public enum EnumObjDiscarded
        {
            Yes,
            No,
            // Names the callers use
            EjectSuccessful,
            Unchecked
        };
        /// <summary>
        /// Several aliases below share these four values. Used and used, and Yes, all equal 1.
        /// </summary>
        public enum EnumObjUsed
        {
            unset,
            used,
            notUsed,
            skip,
            // Names the callers use
            NA = unset,
            /// <summary>
            /// Equal to notUsed (2). NA and Unknown both equal unset (0).
            /// </summary>
            No = notUsed,
            Skipped = skip,
            Unknown = unset,
            Used = used,
            Yes = used
        };
    }

    /// <summary>
    /// Standardise constant names across pages and enumerations
    /// </summary>
    public static class DispenseOpt
    {
        /// <summary>
        /// High Volume. Placed into After Open.  Partially duplicates enumeration found on HVWindow.xaml.cs file.
        /// </summary>
        public const string TO_SAMPLE_TUBE = "TO SAMPLE TUBE";
        /// <summary>
        /// Each constant is a distinct exact string. TO_SOURCE and TO_SOURCE_TUBE, for example,
        /// never compare equal.
        /// </summary>
        public const string TO_FILTERED_SAMPLE_TUBE = "TO FILTERED SAMPLE TUBE";
        public const string TO_SOURCE_TUBE = "TO SOURCE TUBE";
        public const string TO_SOURCE = "TO SOURCE";
        public const string TO_TUBE = "TO TUBE";
        public const string TO_TUBE_FIRST_TO_WASTE = "TO TUBE (First to Waste)";
        public const string TO_WASTE = "TO WASTE";
        public const string TO_WASH_STATION = "TO WASH STATION";
        public const string TO_WASTE_TUBE = "TO WASTE TUBE";
        public const string TO_WASTE_PORT = "TO WASTE PORT";
        public const string TO_COLLECT_TUBES= "TO COLLECT TUBES";
        public const string RECYCLE_TO_SOURCE = "RECYCLE TO SOURCE";
        public const string IN_RACK = "IN RACK";
    }

    /// <summary>
    /// Standardise constraint names used with HVWindow and LVMessageBox
    /// </summary>
    public static class DrainRackOpt
    {
        /// <summary>
        /// Plain display strings; any comparison against them must match the exact text and case.
        /// </summary>
        public const string TRAY_PUMP = "TRAY PUMP";
        public const string EXTERTAL_DEVICE = "EXTERNAL DEVICE";
    }

    /// <summary>
    /// UnSet through No are 0 to 4, and the names after them continue from 5 up to Uncap at 14. The
    /// aliases then reuse earlier values.
    /// </summary>
    public enum EnumCapped
    {
        /// <summary>
        /// Description attributes are attached to these two fields only. Reading the attribute
        /// through an alias field such as NA finds nothing.
        /// </summary>
        [System.ComponentModel.Description("")]
        UnSet,
        [System.ComponentModel.Description("WARNING!~Capped Tube with Septum Type may have incorrect volume dispensed.")]
        NotApplicable,
        Yes,
        Yes_NoOffset,
        No,
        // Names the callers use
        Cap_Septum,
        Capped2,
        enCapped,
        NoYes_No,
        OpenYes,
        ScanForced,
        SCREW_CAPPED,
        Skip,
        TRS,
        /// <summary>
        /// Uncap is its own value, 14, while Decapped, NotCapped and Uncapped below all equal No
        /// (4).
        /// </summary>
        Uncap,
        Capped = Yes,
        CappedYes = Yes,
        Decapped = No,
        NA = NotApplicable,
        NotCapped = No,
        NotSet = UnSet,
        Uncapped = No,
        Unknown = UnSet
    }

    /// <summary>
    /// Members without an initializer number themselves by position. Header is 14, and Keypad ends
    /// the implicit run at 38.
    /// </summary>
    public enum EnumDataType
    {
        None,
        Numeric_Integer,
        Numeric_Integer_Neg,
        Numeric_Single,
        Numeric_Single_Neg,
        String,
        StringandEmpty,
        Description,
        Prompt,
        List,
        Boolean,
        DeckGroup,
        ValidDate,
        Minutes,
        Header,
        Logic,
        Notes,
        ShortNotes,
        Test,
        Time,
        // Names the callers use
        AccVortexMixer,
        Assembly,
        Button,
        DECK_STRING,
        DeckGroupCombo,
        DeckGroupList,
        dtMINMAX_FLOAT_RANGE,
        Image,
        LookUp,
        NoOp,
        PopUpSubgroup,
        REFERENCE,
        TaskLocation,
        TubeGroup,
        VAR_EMAIL,
        VOLUMELINE,
        Widget,
        // Kinds of task variable the workflow editor offers
        Dropdown_Select,
        Keypad,
        /// <summary>
        /// From here every name has an initializer, so none of these aliases adds a new value.
        /// </summary>
        text = String,
        BOOL = Boolean,
        Bool = Boolean,
        CHOICE = List,
        COMBOSTRING = List,
        Dbl = Numeric_Single,
        DECIMAL = Numeric_Single,
        DECKGROUP = DeckGroup,
        Double = Numeric_Single,
        Dropdown = List,
        dtHEADER = Header,
        dtSELECT_FROM_LIST = List,
        ENUM = List,
        Enumerator = List,
        eWFint = Numeric_Integer,
        FLOAT = Numeric_Single,
        Float = Numeric_Single,
        FloatNum = Numeric_Single,
        Heading = Header,
        Int = Numeric_Integer,
        INT = Numeric_Integer,
        INT32 = Numeric_Integer,
        Integer = Numeric_Integer,
        INTEGER = Numeric_Integer,
        IntegerNum = Numeric_Integer,
        IntegerNumber = Numeric_Integer,
        ListBox = List,
        ListSelect = List,
        NUM = Numeric_Single,
        Number = Numeric_Single,
        Numeric = Numeric_Single,
        Option = List,
        OPTIONS = List,
        REAL = Numeric_Single,
        Single = Numeric_Single,
        SINGLE = Numeric_Single,
        sn = Numeric_Single,
        SngDat = Numeric_Single,
        STR = String,
        STRING = String,
        STRING_LIST = List,
        StringList = List,
        Text = String,
        TextList = List,
        TypeFloat = Numeric_Single,
        VAR_SINGLE = Numeric_Single,
        VAR_STRING = String,
        VAR_TIME = Time,
        VAR_YESNO = Boolean,
        Varchar = String,
        WholeNumber = Numeric_Integer,
        YN = Boolean,
        ComboBox = List,
        RadioButtonGroup = List,
        SByte = Numeric_Integer,
        TimeSpan = Time,
        Numeric_Parms = Numeric_Single,
        NumericUnits = Numeric_Single,
        DoubleNumeric = Numeric_Single,
        DateTime = Time,
        Alpha_Numeric = String,
        /// <summary>
        /// Label is declared further down, which C# allows inside an enum, so this name resolves to
        /// Header's value of 14.
        /// </summary>
        Text_Data = Label,
        Byte = Numeric_Integer,
        dtINTEGER_RANGE = Numeric_Integer,
        IntegerDelayField = Numeric_Integer,
        dtFLOAT_RANGE = Numeric_Single,
        OnOff = List,
        eWFstringdd = List,
        dtSELECT_FROM_LIST_OR_STR = List,
        // A settings group's heading row, by the names the tasks give it
        Category = Header,
        /// <summary>
        /// Group, Label, Subgroup, Vargroup and Category all equal Header.
        /// </summary>
        Group = Header,
        Label = Header,
        Subgroup = Header,
        Vargroup = Header
    }

    /// <summary>
    /// The data in the database shows a int enumeration stored.
    /// </summary>
    public enum EnumDeleteOptions
    {
        /// <summary>
        /// Stored as numbers, so reordering these members would change the meaning of rows already
        /// saved.
        /// </summary>
        None,
        MarkAsDeleted,
        DeleteFromDatabase
    }

    /// <summary>
    /// NotApplicable is 0, Yes 1 and No 2. None and NotSet map to 0 rather than to No.
    /// </summary>
    public enum EnumEnableVolumeValidation
    {
        NotApplicable,
        Yes,
        No,
        // Names the callers use
        Disable = No,
        Disabled = No,
        Enable = Yes,
        Enabled = Yes,
        /// <summary>
        /// NO and No differ only in case and are both valid names for value 2.
        /// </summary>
        False = No,
        IgnoreValidation = No,
        NO = No,
        None = NotApplicable,
        NotSet = NotApplicable
    }

    /// <summary>
    /// Define the motor foot position states
    /// </summary>
    public enum EnumFootPosition
    {
        /// <summary>
        /// Foot is known to be inserted into the top aligner port.
        /// </summary>      
        None,                // 0
        SafeToMoveAligned,   // 1
        SafeToMove,          // 2
        DefaultSafetyMode,    // 3
        // Names the callers use
        Aligned,
        Aspirate,
        AspirateDispense,
        Find,
        Foot_G_Safe,
        NeedleFilterSheetPull,
        NeedleStripAlign,
        Normal_Safe,
        NotAssigned,
        Pickup,
        RackScan,
        SAFE_FOR_CARRY_EXTRACT,
        /// <summary>
        /// Has no initializer, so it is a new value, 16, and not equal to SafeToMove (2). Every
        /// name from Aligned through Wash continues upward from 4.
        /// </summary>
        SAFE_FOR_MOVE,
        SPEED_SAFE,
        TipCleanPos,
        TipFilterSheetPull,
        Transfer,
        up,
        Wash
    };
}
