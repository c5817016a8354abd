/*
 * Reads a tube's barcode by having the sampler pick the tube up, spin it one way and then the
 * other, and read the scanner after each spin. ReadNextBarCode advances the deck group's object
 * cursor and hands off to ReadBarcode. ReadBarcode optionally moves to the tube, then picks it up
 * and lowers it. It then calls SpinGripper and RetrieveBarcode twice per attempt, making up to two
 * attempts at different spin speeds. A barcode is accepted only when both directional reads agree,
 * and it is then written onto the deck object. All motion goes through
 * MoveCommands.Instance.MultiMove, and the scanner is re-armed with BarcodeEnable before each
 * read.
 */
using System;
using System.Data.Linq;

using daltaRa.Common;
using daltaRa.Sampler;
using daltaRa.Commands;
using daltaRa.Database;

namespace daltaRa.Commands
{
    /// <summary>
    /// Command wrapper for barcode reading, normally reached through the synchronized Instance
    /// singleton rather than constructed directly.
    /// </summary>
    public class BarcodeCommands : CommandBase, IDisposable
    {
        private static BarcodeCommands m_instance;

        private TM_Gripper_Tool m_TM_Gripper_Tool;

        public BarcodeCommands()
        {
            m_TM_Gripper_Tool = new TM_Gripper_Tool();
        }

        /// <summary>
        /// Lazily creates the shared instance on first get; both accessors lock on the type, so
        /// concurrent first calls build only one instance.
        /// </summary>
        public static BarcodeCommands Instance
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new BarcodeCommands();
                }

                return m_instance;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                // Assigning any value, including a new instance, does not store it: the current
                // instance is disposed and the slot cleared, so the next get builds a fresh one.
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        /// <summary>
        /// Direction pairs with a fixed target on the spin axis: AntiCW_Up drives toward 40.97 and
        /// CW_Down toward 59.22 in the non-paused SpinGripper.
        /// </summary>
        public enum eSpinDirection
        {
            AntiCW_Up,
            CW_Down
        }
        /// <summary>
        /// Reads the next deck object in place, with no setup move and andRecord false, unlike
        /// ReadBarcode's defaults of true.
        /// </summary>
        public CompletionCode ReadNextBarCode(wfDeckGroup dg)
        {

            // A return of -1 from the cursor advance means there is no further object, so nothing
            // is moved or read.
            if (dg.SetNextObjIndex(false) == -1)
                return CompletionCode.ID_No_Record_Found;

            return ReadBarcode(dg, dg.CurrentObjIndex, false, false);
        }

        /// <summary>
        /// Same as the short overload but lets the caller choose whether to move to the tube first;
        /// CurrentObjIndex is read only after SetNextObjIndex has advanced it.
        /// </summary>
        public CompletionCode ReadNextBarCode(wfDeckGroup dg, bool withmove, bool andRecord)
        {
            if (dg.SetNextObjIndex(false) == -1)
                return CompletionCode.ID_No_Record_Found;

            return ReadBarcode(dg, dg.CurrentObjIndex, withmove, andRecord);
        }

        /// <summary>
        /// Returns the first failing CompletionCode from the setup move, pickup or lowering move;
        /// otherwise returns ID_Successful on a confirmed read, or ID_Barcode_Mismatch if both
        /// attempts disagree or read nothing.
        /// </summary>
        public CompletionCode ReadBarcode(wfDeckGroup dg, int objIndex, bool withmove = true, bool andRecord = true)
        {
            int tubeRackPos;
            DbRack tubeRack;

            GetPhysicalTranslation(dg, objIndex, out tubeRack, out tubeRackPos);

            CompletionCode cc = CompletionCode.ID_Successful;

            // Skipping the setup move assumes the sampler is already positioned at objIndex, as in
            // the ReadNextBarCode(dg) path.
            if (withmove)
            {
                cc = TubeCommands.Instance.GotoSetup(dg, objIndex,
                                                     daltaRaSampler.MoveMode.Clamp,
                                                     true, true, true, false);

                if (cc != CompletionCode.ID_Successful)
                    return cc;
            }

            // Pickup uses the shared TM_Gripper_Tool instance; a failure here aborts before any
            // lowering or spin.
            cc = TM_Gripper_Tool.Instance.PickUpTube(dg);

            if (cc != CompletionCode.ID_Successful)
                return cc;

            //  reset zpos to lowest position for the largest tube to be rotated and go 
            //  backup a  bit so there is no collision while rotating

            cc = MoveCommands.Instance.MultiMove(MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 35f, Speed.Z ,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, MoveCommands.GripperIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 "All", daltaRaSampler.FootMoveMode.Absolute);
           

            // The tube must be at the 35 position before spinning, so a failed move stops the
            // read.
            if (cc != CompletionCode.ID_Successful)
                return cc;

            // One spin speed per attempt: the first pass spins at 13 and, only if it fails to
            // confirm, the second at 3.
            float[] tempSpeedForDiffTubeType = new float[2]; // 2 based on existing 2 tube types

            tempSpeedForDiffTubeType[0] = 13f;  
            tempSpeedForDiffTubeType[1] = 3f;

            // Starts at -1 so the increment at the top of the loop makes the first index 0.
            int iTubeType = -1;

            string codeUp = string.Empty, codeDown = string.Empty;
            
            // With the while test iTubeType <= 0, the loop runs at most twice: pass one uses index
            // 0, leaves iTubeType at 0 and repeats; pass two uses index 1 and exits.
            do
            {
                iTubeType++;

                // The scanner is re-armed before each spin so that each read gets a fresh scan.
                daltaRaSampler.Instance.BarcodeEnable(true);

                SpinGripper(tempSpeedForDiffTubeType[iTubeType], eSpinDirection.AntiCW_Up, false); 
                
                codeUp = RetrieveBarcode();

                daltaRaSampler.Instance.BarcodeEnable(true);

                //  rotate 180
                SpinGripper(tempSpeedForDiffTubeType[iTubeType], eSpinDirection.CW_Down, false);

                codeDown = RetrieveBarcode();

                // Both reads must be non-empty and identical; an empty string from RetrieveBarcode
                // (null reply) can never confirm, even if both reads are empty.
                if (codeUp != string.Empty && codeUp == codeDown)
                {
                    // The confirmed code is stored on the deck object only here, so a mismatch
                    // leaves any earlier BarCode value unchanged.
                    dg.DeckObjects[objIndex].BarCode = codeUp;
                    cc = CompletionCode.ID_Successful;
                    break;
                }

                Console.WriteLine(string.Format("    ####>>>  Barcodes could not be confirmed({0}, {1})", codeUp, codeDown));
                // Overwritten by ID_Successful if the second attempt confirms; after two failures
                // this mismatch code is returned.
                cc = CompletionCode.ID_Barcode_Mismatch;

            } while (iTubeType <= 0);

            return cc;
        }

        /// <summary>
        /// In demo mode this returns a fixed code without talking to the sampler, so both reads
        /// always match and ReadBarcode succeeds on the first pass.
        /// </summary>
        public string RetrieveBarcode()
        {
            if (Mode.IsDemo)
                return "DemoBC_1";
            
            // Formats the scanner query as "n,0" and sends it through the sampler's command
            // channel.
            string sendMessage = string.Format("{0},{1}", "n", 0);

            var ret = daltaRaSampler.Instance.SendCommand_Command(sendMessage);
            // The reply is logged to the console and the command log before the null check, so a
            // null reply is logged as an empty message.
            Console.WriteLine(string.Format("BARCODE: {0}", ret.Message));
            CommandLogsService.AddCommandLogEvent("BARCODE", "", string.Format("BARCODE: {0}", ret.Message), "");

            // Null is mapped to string.Empty, so callers need only compare against string.Empty.
            if (ret.Message == null)
                return string.Empty;
            else
                return ret.Message;

        }

        /// <summary>
        /// Default spin at speed 20 that goes to 40.97 and back to 59.22.
        /// </summary>
        public CompletionCode SpinGripper()
        {
            return SpinGripper(20f, true);
        }

        /// <summary>
        /// Drives the spin axis to 40.97 and, when andReturn is true, back to 59.22; the result is
        /// the last move's code, so a failure of the first move is lost if the return move
        /// succeeds.
        /// </summary>
        public CompletionCode SpinGripper(float speed, bool andReturn)
        {
            CompletionCode cc = CompletionCode.ID_Barcode_Mismatch;

            cc = MoveCommands.Instance.MultiMove(MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, MoveCommands.GripperIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 40.97f, speed, -1,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 "All", daltaRaSampler.FootMoveMode.Absolute);

            if (andReturn == true)
            {
                cc = MoveCommands.Instance.MultiMove(MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, MoveCommands.GripperIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 59.22f, speed, -1,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 "All", daltaRaSampler.FootMoveMode.Absolute);
            }

            return cc;
        }

        /// <summary>
        /// Single-direction spin; with pauseDuringRotate the axis is stepped in small increments
        /// and the scanner is re-armed between them, otherwise it moves in one MultiMove.
        /// </summary>
        public CompletionCode SpinGripper(float speed, eSpinDirection spinDirection, bool pauseDuringRotate = false)
        {
            CompletionCode cc = CompletionCode.ID_Barcode_Mismatch;
            if (pauseDuringRotate == true)
            {
                float somex = 0f;
                float somey = 0f;

                // The paused path starts from the opposite end of the travel for each direction:
                // 59.22 stepping down for AntiCW_Up, 40.97 stepping up for CW_Down.
                float zPos = spinDirection == eSpinDirection.AntiCW_Up ? 59.22f : 40.97f;

                int nSteps = 16;

                if (spinDirection == eSpinDirection.AntiCW_Up)
                {

                    // 19 / nSteps is integer division, 19 / 16 = 1, so each of the 16 steps moves
                    // by 1.0, taking zPos from 59.22 to 43.22.
                    somex = 19 / nSteps;

                    // The post-decrement test runs the body exactly nSteps (16) times.
                    while (nSteps-- > 0)
                    {
                        cc = MoveCommands.Instance.MultiMove(MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, MoveCommands.GripperIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 zPos -= somex, speed, -1,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 "All", daltaRaSampler.FootMoveMode.Absolute);
                        daltaRaSampler.Instance.BarcodeEnable(true);
                        // A 50 ms pause after each step and re-arm gives the scanner time to read,
                        // about 800 ms over 16 steps.
                        System.Threading.Thread.Sleep(50);

                    }
                }
                else
                {
                    // Same step size of 1.0 upward, taking zPos from 40.97 to 56.97 over the 16
                    // steps.
                    somey = 19 / nSteps;

                    while (nSteps-- > 0)
                    {
                        cc = MoveCommands.Instance.MultiMove(MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, MoveCommands.GripperIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 zPos += somey, speed, -1,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 "All", daltaRaSampler.FootMoveMode.Absolute);
                        daltaRaSampler.Instance.BarcodeEnable(true);
                        System.Threading.Thread.Sleep(50);
                    }
                    
                }
                // Returns only the last step's move result; earlier step results are overwritten.
                return cc;
            }


            // Non-paused path: one absolute move straight to the end position for the direction.
            switch (spinDirection)
            {
                case eSpinDirection.AntiCW_Up:

                    cc = MoveCommands.Instance.MultiMove(MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, MoveCommands.GripperIgnore,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                 40.97f, speed, -1,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 MoveCommands.PositionIgnore, 0F,
                                                 "All", daltaRaSampler.FootMoveMode.Absolute);
                    break;
                case eSpinDirection.CW_Down:
                    cc = MoveCommands.Instance.MultiMove(MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                MoveCommands.PositionIgnore, MoveCommands.PositionIgnore,
                                                MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, MoveCommands.GripperIgnore,
                                                MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                MoveCommands.PositionIgnore, MoveCommands.PositionIgnore, -1,
                                                59.22f, speed, -1,
                                                MoveCommands.PositionIgnore, 0F,
                                                MoveCommands.PositionIgnore, 0F,
                                                "All", daltaRaSampler.FootMoveMode.Absolute);
                    break;

                // No other enum value exists, but an undefined cast value would fall through here
                // and return the initial ID_Barcode_Mismatch.
                default:
                    break;
            }
            return cc;
        }
    }
}
