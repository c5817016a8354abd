/*
 * Sends a command to an accessory through the sampler, retrying until the reply echoes the
 * command, and aborts the workflow if the exchange is aborted. A static flag blocks overlapping
 * calls, so a second caller gets a METHOD_IN_USE response instead of waiting.
 */
using daltaRa.Data;
using daltaRa.Common;
using daltaRa.Database;
using TelroLix.Core;

namespace daltaRa.Sampler
{
    public class AccessoryComms
    {
        /// <summary>
        /// Set for the whole call and cleared in the finally block, so every exit, including demo
        /// mode and exceptions, releases it.
        /// </summary>
        public static bool SendAccessoryCommandInUse = false;
        public const string METHOD_IN_USE = "__IN_USE__";

        public static SamplerResponse SendAccessoryCommand(int accessoryAddress, int digitalPortOut, int digitalPortIn, string command, bool critical = false, int retries = 5, string classID = "", bool testOnly = false)
        {
            if (SendAccessoryCommandInUse)
                return new SamplerResponse(METHOD_IN_USE);

            SendAccessoryCommandInUse = true;

            try
            {
                SamplerResponse resp = null;
                int i = 0;
                bool r = false;
                // Demo mode returns null, the same value as exhausted retries.
                if (Mode.IsDemo) return null;
                do
                {
                    resp = daltaRaSampler.Instance.Accessory_Comms(digitalPortOut, digitalPortIn, accessoryAddress, command, true);

                    if (resp.CompletionCode == CompletionCode.Aborted)
                    {
                        if (testOnly) return resp;

                        string s = string.Format("Communications with the {0} failed. Workflow will be aborted",
                            classID == "" ? "Accessory" : SysData.UofW.RackClasses.GetSingle(classID).Name);
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.AbortWorkflow, s);
                        return resp;
                    }

                    if (resp != null && resp.Message.Length > 1)
                        if (r = resp.Message[1] == command[0]) return resp;
                    if (r) break; //we had a successful communication, so get out of here
                } while (++i < retries);

                return null;
            }
            finally
            {
                SendAccessoryCommandInUse = false;
            }
        }
    }
}
