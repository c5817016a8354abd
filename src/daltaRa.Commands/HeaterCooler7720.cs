/*
 * Waits for a heater-cooler and simulates one for demo use. WaitForRackReady blocks while the
 * background process list holds WaitForHeaterCooler, polling sampler status every 100 ms, then
 * removes the entry. StartDemo prepares the TempControl singleton and returns a fixed successful
 * sampler response.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using daltaRa.Common;
using static daltaRa.Common.BackgroundProcesses;
using static daltaRa.Sampler.AccessoryRead;
using daltaRa.Sampler;

namespace daltaRa.Commands
{
    public class HeaterCooler7720 : CommandBase
    {
        /// <summary>
        /// Returns true in every case; the loop ends only once the entry has left the list.
        /// </summary>
        public static bool WaitForRackReady(wfDeckGroup dg = null)
        {
            if (BackGroundProcesses.Contains(ActiveProcess.WaitForHeaterCooler))
            {
                do
                {
                    daltaRaSampler.Instance.GetStatus();
                    Thread.Sleep(100);
                } while (BackGroundProcesses.Contains(ActiveProcess.WaitForHeaterCooler));

                //don't forget to remove HC from the list. We are done waiting for it to be ready now
                BackGroundProcesses.Remove(ActiveProcess.WaitForHeaterCooler);
            }
            return true;
        }

        public static SamplerResponse StartDemo()
        {
            TempControl.Instance.tempTime = DateTime.Now;
            if (AccData.HeaterCooler.WaitForStable)
                TempControl.Instance.stabilise_Sec = 20;
            else
                TempControl.Instance.stabilise_Sec = 0;
            TempControl.Instance.heaterStatus = 2;
            // The response text is framed with control characters 2, 4 and 3 and carries Success
            // as its completion code.
            return new SamplerResponse(string.Format("{0},M,0,{1}{2},{3}", (char)02, "X", (char)04, (char)03)) { CompletionCode = CompletionCode.Success };
        }
    }
}
