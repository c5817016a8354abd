using System;
using System.Collections.Generic;
using System.Timers;
using System.Text;
using daltaRa.Common;
using System.Threading;
using static daltaRa.Common.WF_RUN_TIME;
using Ascii = daltaRa.Sampler.MyConstants;

namespace daltaRa.Sampler
{
    public class RFID : SamplerBase, IDisposable
    {
        #region Fields

            //Values that should be used based-on experience (if the response doesn't contain
            // expected values from the expected block, the sampler doesn't have time to react accordingly
            // and the response will stop at an empty response, and might not pick-up again until the next retry occurs)
            public const int EXPECTED_RFID_RESPONSE_LENGTH = 8;
            public const int VALID_RFID_RESPONSE_MIN_RETRIES = 3;
            public const int VALID_RFID_RESPONSE_MAX_RETRIES = 10;
            public const string RFID_CLASSID_BLOCK = "RB05";
            public const string RFID_SERIALNUM_BLOCK = "RB06";
            public const int COMMON_RFID_RESPONSE_MIN_RETRIES = 1;
            public const int COMMON_RFID_RESPONSE_MAX_RETRIES = 5;

            // This static variable holds the only instance of the singleton.
            private static RFID m_instance;
            eTimer et = new eTimer();

            public int emptyResponses = 0;
        #endregion

        #region Locals

            #region Data
            public string Part1 { get; set; }
            public string Part2 { get; set; }
            public float Pos { get; set; }
            public int Index { get; set; }
            public string Class { get; set; }
            public string locked { get; set; }
            public string Option { get; set; }
            public string Tag { get; set; }
            public string SerialNo { get; set; }
        #endregion

            #region Built-In Functions
            public static RFID Instance
            {
                [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    // Uses a "lazily initialized" singleton pattern. The instance
                    // isn't created until the first call to this getter.
                    if (m_instance == null)
                        m_instance = new RFID();

                    return m_instance;
                }
                [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    // The setter ignores the value it is given. Any assignment disposes the
                    // current instance, and the next get creates a new one.
                    if (m_instance != null)
                    {
                        m_instance.Dispose();
                        m_instance = null;
                    }
                }
            }
        #endregion

        #region Timers
        #endregion

        #endregion

        #region Constructor Destructors

        public RFID()
        {
            Clear();
        }
        #endregion

        #region Properties
        #endregion

        #region Methods
            public void Clear()
            {
                Pos = 0;
                Tag = "";
                Class = "";
            }

            public void TurnRFID_On()
            {
                // Switches the reader on. The 20 ms pause gives it time to settle before the next
                // command.
                string fullCommand = string.Format("{0},1,SRA{1}", daltaRaSampler.PASSTHROUGH_COMMAND, Ascii.CR);
                SamplerResponse sr = daltaRaSampler.Instance.SendCommand_Command(fullCommand);
                et.eSleep(20);
            }

            /// <summary>
            /// Return an error string if a duplicate tag is found
            /// </summary>
            /// <param name="toolID"></param>
            /// <returns></returns>
            public string ReturnDuplicatTag(string[] toolID)
            {
                List<string> _TagList = new List<string>();
                string errMsg = string.Empty;

                foreach (string tagstr in toolID)
                {
                    if (tagstr != null)
                    {
                        if (_TagList.Contains(tagstr))
                        {
                            errMsg = tagstr;    
                            break;
                        }
                        else
                            _TagList.Add(tagstr);
                    }
                }
                _TagList.Clear();
                _TagList = null;

                return errMsg;
            }

            #region Information Conversion

            #region Tag ID

            public string ParseSerialNo()
            {
                return ParseSerialNo(SerialNo);
            }

            #endregion

            #region Class Id

            public bool IsValidClass(SamplerResponse sr)
            {

                // A valid class response is exactly 8 characters, and its first four characters
                // are numeric and not "0000".
                if (sr == null || sr.Message == string.Empty || sr.Message.Length != RFID.EXPECTED_RFID_RESPONSE_LENGTH)
                {
                    return false;
                }

                string str = sr.Message.Substring(0, 4);
                int intValue;

                if (str != "0000" && int.TryParse(str, out intValue))
                {
                    return true;
                }

                return false;
            }

            public bool IsValidClassFormat(string classID)
            {
                int intValue;
                bool valid = false;

                // int.TryParse accepts a sign and surrounding whitespace, so a value like "-12"
                // passes this check as well.
                if (classID != "0000" && int.TryParse(classID, out intValue))
                {
                    valid = true;
                }

                return valid;
            }

            #endregion

            #region Serial Number

            public bool IsValidSerialNoFormat(string sno, string ClassID = "")
            {
                bool isNewSNo = false; 

                // Serial numbers starting with "0000" are accepted without any further character
                // checks.
                if (sno.StartsWith("0000"))
                {
                    return true;
                }
                
                /* Check to see if old or new serial no */
                char[] chrArr = sno.Substring(0, 1).ToCharArray();

                // A leading digit, between '/' and ':', marks the new format: digit, digit,
                // letter, letter, digit. The old format is letter, letter, digit, digit, letter.
                if (chrArr[0] > '/' && chrArr[0] < ':') // is number = new serial no.
                    isNewSNo = true;

                if (!isNewSNo)
                {
                    for (int i = 0; i < sno.Length; i++)
                    {
                        chrArr = sno.Substring(i, 1).ToCharArray();

                        // Only positions 0 to 4 are checked, so characters past the fifth pass
                        // unchecked. An empty sno throws at the Substring(0, 1) call above.
                        switch (i)
                        {
                            case 0:
                            case 1:
                            case 4:
                                if (chrArr[0] < 'A' || chrArr[0] > 'Z')
                                {
                                    return false;
                                }
                                break;
                            case 2:
                            case 3:
                                if (chrArr[0] < '0' || chrArr[0] > '9')
                                {
                                    return false;
                                }
                                break;
                        }
                    }
                }
                else // Using new format
                {
                    for (int i = 0; i < sno.Length; i++)
                    {
                        chrArr = sno.Substring(i, 1).ToCharArray();

                        switch (i)
                        {
                            
                            case 2:
                            case 3:
                                if (chrArr[0] < 'A' || chrArr[0] > 'Z')
                                {
                                    return false;
                                }
                                break;
                            case 0:
                            case 1:
                            case 4:
                                if (chrArr[0] < '0' || chrArr[0] > '9')
                                {
                                    return false;
                                }
                                break;
                        }
                    }
                }
                return true;
            }

            public string ParseSerialNo(string SerialNo)
            {
                // The length check uses the max-retries constant, which is 10. That equals five
                // two-digit ASCII codes, e.g. "5048484852" gives "2004".
                if (SerialNo.Length != RFID.VALID_RFID_RESPONSE_MAX_RETRIES)
                {
                    return "?";
                }

                string str_SerialNo = string.Empty;
                // ASCII from RFID Tag Reader:
                // 50 48 48 48 - “2000”
                // 50 46 48 52 - “2004” for test.
                try
                {
                    // Each pair of decimal digits is one character code. A non-numeric pair makes
                    // int.Parse throw, and the whole result becomes "?".
                    for (int i = 0; i < SerialNo.Length - 1; i = i + 2)
                    {
                        str_SerialNo += ((char)int.Parse(SerialNo.Substring(i, 2))).ToString();
                    }
                }
                catch
                {
                    str_SerialNo = "?";
                }
                return str_SerialNo;
            }
            #endregion

            #endregion

            #region Write
            public bool WriteRFID(int DataBlock, string txt)
            {
                bool returnValue;
                try
                {
                    // The block number is zero-padded to two digits, so 5 becomes "WB05".
                    string fullCommand = string.Format("{0},1,WB{1}{2}\r", daltaRaSampler.PASSTHROUGH_COMMAND, DataBlock.ToString().PadLeft(2,'0'), txt);
                    SamplerResponse sr = daltaRaSampler.Instance.SendCommand_Command(fullCommand);
                    et.eSleep(100);
                    SamplerResponse rfidResponse = GetRFIDResponse();
                    // Success means the block read back matches txt exactly. A null read-back
                    // counts as a failed write.
                    SamplerResponse readBack = GetRFID_BlocK(DataBlock);
                    returnValue = readBack != null && readBack.Message == txt;
                }
                catch (Exception e)
                {
                    throw new Exception("[SAMPLER:]Error writing RFID information: " + e.Message);
                }

                return returnValue;
            }

            /// <summary>
            /// Sends the message to the Sampler to write the RFID serial number and tool type to the RFID chip,
            /// gets the response and then reads them back to verify the values were write. 
            /// </summary>
            /// <param name="toolClass">Switch Class</param>
            /// <param name="locked">Lock status</param>
            /// <param name="serialNo">Old format = XXXXX</param>
            /// <returns>T/F = Success, value written was read back validated.</returns>
            public bool WriteToolRFID(string toolClass, string locked, string serialNo, int block = 0)
            {
                bool success = true;
                string data;
                string data2 = string.Empty;

                // Inputs of the wrong length are rejected before anything is sent to the reader.
                if (toolClass.Length != 4)
                {
                    return false;
                }

                if (locked.Length != 2)
                {
                    return false;
                }

                if (serialNo.Length != 5)
                {
                    return false;
                }

                char[] chrArr = null;
                int retry = 0, maxRetries = 5;

                StringBuilder sbWriteRFID = new StringBuilder();

                // Passing block 0 writes both blocks: block 5 first, then block 6 only if block 5
                // succeeded.
                if ((block == (int)EnumRFIDBlock.RFID_CLASS_LOCK_INDEX) || (block == 0))
                {
                    chrArr = serialNo.Substring(0, 1).ToCharArray(); //Get the first letter of serial no for tool RFID
                    sbWriteRFID.Append(toolClass);
                    sbWriteRFID.Append(locked);
                    // Block 5 holds the class (4 characters), the lock (2 characters) and the
                    // decimal character code of the serial's first character. E.g. class "0120",
                    // lock "00", 'N' gives "012000" plus "78".
                    sbWriteRFID.Append((int)chrArr[0]);
                    data = sbWriteRFID.ToString();

                    //Write the data to RFID Tag
                    do
                    {
                        success = WriteRFID((int)EnumRFIDBlock.RFID_CLASS_LOCK_INDEX, data);

                        if (success)
                            break;
                        else
                        {
                            Thread.Sleep(50);
                            retry++;
                        }

                    } while (retry <= maxRetries);


                    if (CommonSettings.Write_To_Console)
                    {
                        if (!success)
                            Console.WriteLine("RFID Write to block 5 failed");
                    }
                }

                if (!success)
                    return false;

                if ((block == (int)EnumRFIDBlock.RFID_SERIAL_NUMBER_INDEX) || (block == 0))
                {
                    // Block 6 holds the decimal codes of serial characters 2 to 5 concatenated,
                    // e.g. "P9DY" gives "80576889".
                    for (int i = 1; i < serialNo.Length; i++)
                    {
                        chrArr = serialNo.Substring(i, 1).ToCharArray();
                        data2 += (int)chrArr[0];
                    }

                    //Write the data to RFID Tag
                    do
                    {
                        // The retry count is not reset after the block 5 loop. Retries used on
                        // block 5 therefore reduce the attempts left for block 6.
                        success = WriteRFID((int)EnumRFIDBlock.RFID_SERIAL_NUMBER_INDEX, data2);

                        if (success)
                            break;

                        retry++;

                    } while (retry <= maxRetries);

                    if (CommonSettings.Write_To_Console)
                    {
                        if (!success)
                            Console.WriteLine("RFID Write to block 6 failed");
                    }

                }

                if (!success)
                    return false;

                return true;
            }
            #endregion

            #region Read

            public void BlockRFIDBuffer(bool value)
            {
                if (value)
                    daltaRaSampler.Instance.SendCommand_Command(string.Format("{0},{1},{2}", daltaRaSampler.PASSTHROUGH_COMMAND, "2", "1"));
                else
                    daltaRaSampler.Instance.SendCommand_Command(string.Format("{0},{1},{2}", daltaRaSampler.PASSTHROUGH_COMMAND, "2", "0"));
            }

            public SamplerResponse GetRFIDResponse()
            {
                // U,0
                SamplerResponse sr = daltaRaSampler.Instance.SendCommand_Command(string.Format("{0},{1}", daltaRaSampler.PASSTHROUGH_COMMAND, 0));
                // A null or "?" response resets the empty counter and returns null. The caller
                // cannot tell this apart from no tag being present.
                if (sr == null || sr.Message.StartsWith("?"))
                {
                    emptyResponses = 0;
                    return null;
                }
                string response = new string(sr.Buffer);
                // Only an empty message inside the exact STX,cmd,0,,ETX frame counts as empty. Any
                // other response resets the consecutive counter.
                if (sr.Message == string.Empty && response == string.Format("{0},{1},{2},{3},{4}", Ascii.STX, daltaRaSampler.PASSTHROUGH_COMMAND, 0, string.Empty, Ascii.ETX))
                    emptyResponses++;
                else
                    emptyResponses = 0;

                return sr;
            }


            public SamplerResponse GetRFID_BlocK(int DataBlock)
            {
                string fullCommand = string.Format("{0},1,RB{1}\r", daltaRaSampler.PASSTHROUGH_COMMAND, DataBlock.ToString().PadLeft(2, '0'));
                daltaRaSampler.Instance.SendCommand_Command(fullCommand);
                et.eSleep(200);

                SamplerResponse sr = GetRFIDResponse();

                if (sr == null || sr.Message.StartsWith("?"))
                {
                    return null;
                }

                return sr;
            }

            /* Added designated functions for class and serial number retrieval over the general block function because the general 
             * function doesn't always provide the RFID Response we're looking for. (This was not verifiably an issue until we added to 
             * the retrieval process at the end of processing. Items/racks may have already failed to retrieve the appropriate response and 
             * we need to allow those items through (so they can be processed and come next year to be checked out). */
            /// <summary>
            /// More verbose function that provides retries so we can be more certain that the response is captured properly by the staging rack RFID unit for Class ID.
            /// </summary>
            public SamplerResponse GetRFIDResponseWithClassID(bool useMaxRetries = false)
            {
                return GetCommonRFIDResponse(RFID_CLASSID_BLOCK, useMaxRetries);
            }

            /// <summary>
            /// More verbose function that provides retries so we can be more certain that the response is captured properly by the staging rack RFID unit for Class ID.
            /// </summary>
            public SamplerResponse GetRFIDResponseWithSerialNumber(bool useMaxRetries = false)
            {
                return GetCommonRFIDResponse(RFID_SERIALNUM_BLOCK, useMaxRetries);
            }

            private SamplerResponse GetCommonRFIDResponse(string RFIDBlock, bool useMaxRetries = false)
            {
                SamplerResponse sr;

                //Another extra check because we have to make sure we always read the correct value. Let's read twice, if they match, then retrieve it.
                //This has to be done in each function because the underlying command needs to be dynamic.
                int retriesRemaining = COMMON_RFID_RESPONSE_MIN_RETRIES;
                if (useMaxRetries)
                {
                    retriesRemaining = COMMON_RFID_RESPONSE_MAX_RETRIES;
                }

                do
                {
                    sr = GetCommonValidRFIDResponse(RFIDBlock, useMaxRetries);
                    
                    // An attempt counts as a success only when the agreed message is exactly 8
                    // characters. Otherwise the outer loop retries, once by default or up to 5
                    // times with useMaxRetries.
                    if (sr != null && sr.Message.Length == EXPECTED_RFID_RESPONSE_LENGTH)
                    {
                        break;
                    }

                    if (useMaxRetries)
                    {
                        // retriesRemaining starts at 5 here, so the first failure shows "Attempts:
                        // 1 of 5".
                        int retryAttempt = (COMMON_RFID_RESPONSE_MAX_RETRIES - retriesRemaining) + 1;
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.ClearRackVerificationMessage, "1,Reading Rack RFID. Attempts: " + retryAttempt.ToString() + " of " + COMMON_RFID_RESPONSE_MAX_RETRIES.ToString());
                    }

                } while (--retriesRemaining > 0); //this condition/assignment construct is best practice so we don't try to make a redundant assignment at the bottom of the stack due to this being within the condition. We need to eat it.

                // The rack verification message is always cleared on exit, whether the read
                // succeeded or failed.
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.ClearRackVerificationMessage, "0");

                if (retriesRemaining <= 0 && useMaxRetries)
                {
                    SysDebug.WriteDebug("Common RFID Response Check - Reached Total Retries: " + VALID_RFID_RESPONSE_MAX_RETRIES.ToString()
                                        + ". Last RFID Response: " + (sr != null ? sr.Message : ""));
                }

                // A response of the wrong length is never returned. Callers see null instead.
                if (sr != null && sr.Message.Length != EXPECTED_RFID_RESPONSE_LENGTH)
                {    
                    sr = null;
                }
                return sr;
            }

            /// <summary>
            /// Function that provides full class and serial number retrieval in combination with a response of 8-bytes (as expected) for the staging rack.
            /// 
            /// Example: Typically for switches, the response is class ID (0120) followed by the serial number (NP9DY).
            /// This function captures the response for each and validates it expects 8 bytes in length (i.e. "0120NP9DY").
            /// It also provides a third call to see if the item length was correct but the response contained the incorrect data.
            /// </summary>
            /// <param name="RFIDBlock"></param>
            /// <returns></returns>
            private SamplerResponse GetCommonValidRFIDResponse(string RFIDBlock, bool useMaxRetries)
            {
                SamplerResponse sr1 = GetValidRFIDResponse(RFIDBlock, useMaxRetries, 50);
                SamplerResponse sr2 = GetValidRFIDResponse(RFIDBlock, useMaxRetries, 50);

                // Two reads are compared by message, with null treated as empty. If they disagree,
                // a third read decides, and it is returned only if it matches one of the first
                // two. Otherwise null is returned.
                if ((sr1 != null ? sr1.Message : string.Empty) != (sr2 != null ? sr2.Message : string.Empty))
                {
                    SamplerResponse sr3 = GetValidRFIDResponse(RFIDBlock, useMaxRetries, 50);
                    if ((sr3 != null ? sr3.Message : string.Empty) == (sr1 != null ? sr1.Message : string.Empty) || (sr3 != null ? sr3.Message : string.Empty) == (sr2 != null ? sr2.Message : string.Empty))
                    {
                        return sr3;
                    }
                    return null;
                }
                return sr1;
            }

            public SamplerResponse GetValidRFIDResponse(string RFIDBlock, bool useMaxRetries = false, int sleep = 50)
            {
                // With the prefix decrement, 3 means at most 3 send-and-read attempts, or 10 with
                // useMaxRetries.
                int retriesRemaining = VALID_RFID_RESPONSE_MIN_RETRIES;
                if (useMaxRetries)
                {
                    retriesRemaining = VALID_RFID_RESPONSE_MAX_RETRIES;
                }

                SamplerResponse sr;
                do
                {
                    //This will return an empty response string ("") after VALID_RFID_RESPONSE_MAX_RETRIES returns a bad response (not empty or correct length) = whatever the length of the message is. 
                    daltaRaSampler.Instance.SendCommand_Command(string.Format("{0},1,{1}\r", daltaRaSampler.PASSTHROUGH_COMMAND, RFIDBlock));
                    // The pause gives the reader time to answer before the buffer is polled. Too
                    // short a pause tends to return empty responses.
                    Thread.Sleep(sleep);
                    sr = GetRFIDResponse();
                    
                    if (sr != null && sr.Message.Length == EXPECTED_RFID_RESPONSE_LENGTH)
                    {
                        break;
                    }

                } while (--retriesRemaining > 0); //this condition/assignment construct is best practice so we don't try to make a redundant assignment at the bottom of the stack due to this being within the condition. We need to eat it.

                if (retriesRemaining <= 0 && useMaxRetries)
                {
                    SysDebug.WriteDebug("Common RFID Response Check - Reached Total Retries: " + VALID_RFID_RESPONSE_MAX_RETRIES.ToString()
                                        + ". Last RFID Response: " + (sr != null ? sr.Message : ""));
                }

                if (sr != null && sr.Message.Length != EXPECTED_RFID_RESPONSE_LENGTH)
                {
                    sr = null;
                }
                return sr;
            }

            public SamplerResponse GetRFID_ClassID(int sleep = 50)
            {
                string fullCommand = "1,RB05\r";
                SamplerResponse sr;
                // Up to three attempts are made. The last response is returned even if its length
                // is wrong, unlike GetValidRFIDResponse.
                int tryRetry = 3;

                do
                {
                    daltaRaSampler.Instance.SendCommand_Command(string.Format("{0},{1}", daltaRaSampler.PASSTHROUGH_COMMAND, fullCommand));
                    System.Threading.Thread.Sleep(sleep);
                    sr = GetRFIDResponse();

                    if (sr != null && sr.Message.Length == EXPECTED_RFID_RESPONSE_LENGTH)
                    {
                        break;
                    }

                    --tryRetry;
                    
                } while (tryRetry > 0);

                Console.WriteLine("Retries: " + tryRetry);

                return sr;
            }

            public SamplerResponse GetRFID_SNo(int sleep = 50)
            {
                //Override minimum sleep since we are logging and it obfuscates the return buffered result
                if (SysDebug.GetBufferedLinesCount() == 0)
                    sleep = 100;

                string fullCommand = "1,RB06\r";
                daltaRaSampler.Instance.SendCommand_Command(string.Format("{0},{1}", daltaRaSampler.PASSTHROUGH_COMMAND, fullCommand));
                et.eSleep(sleep);
                SamplerResponse sr = GetRFIDResponse();

                if (sr == null || sr.Message.StartsWith("?"))
                {
                    return null;
                }

                return sr;
            }

            #endregion

        public string GetCoilFrequency(string scanType)
        {
           
            SamplerResponse sr;
            int retry = 0;

            //# measure coil freqeuncy
            //  time measurer
            eStopWatch _internalTimer = new eStopWatch("GetCoilFrequency()-RFID.cs", false);
            _internalTimer.Start();

                do
                {
                    retry ++;
                    
                    // Each attempt turns modulation off, waits 1.5 s, then polls the reader. An
                    // empty or "OK" reply is retried, for at most 3 attempts.
                    string fullCommnad = string.Format("{0},1,MOF\r",daltaRaSampler.PASSTHROUGH_COMMAND); // modulation off (coarse)
                    daltaRaSampler.Instance.SendCommand_Command(fullCommnad);
                    Thread.Sleep(1500);

                    fullCommnad = string.Format("{0},0", daltaRaSampler.PASSTHROUGH_COMMAND);
                    sr = daltaRaSampler.Instance.SendCommand_Command(fullCommnad); // read coil freqency

                } while ( retry <= 2 && (sr == null || sr.Message == "" || sr.Message == "OK"));

                if (AppGlobals.runningFromVisualStudio)
                {
                    if (sr == null)
                        Console.WriteLine("******** {0} - Coil Frequency: {1}  [Tries:{2}]", scanType, "NULL", retry);
                    else
                        Console.WriteLine("******** {0} - Coil Frequency: {1}", scanType, sr.Message);
                }

                if (sr == null)
                    SysDebug.WriteDebug(string.Format("{0} - Coil Frequency: {1}  [Tries:{2}]", scanType, "NULL", retry));
                else
                    SysDebug.WriteDebug(string.Format("{0} - Coil Frequency: {1}", scanType, sr.Message));

            // check
            double _actual = _internalTimer.ForceStopInternal();        // ok to stop the timer even ifed not started or already stoped
            _internalTimer.Stop(_internalTimer.Make_RealVsEstimate_ComparisonString("GetCoilFrequency() in RFID.cs", (double)IOPerformanceTable.GET_COIL_FREQUENCY, _actual), 0d);

            // The literal "NULL" is returned when no response was received. Callers must compare
            // against this string, because null is never returned.
            if (sr != null)
                return sr.Message;
            else return "NULL";
        }
        #endregion
    }
}
