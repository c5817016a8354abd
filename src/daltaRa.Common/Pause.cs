/*
 * Blocks the calling thread by spinning on the wall clock until the given seconds pass. A shared
 * static flag ends the loop, and cancelPause clears it to stop the wait early.
 */
using System;
using System.Windows.Forms;
using System.Media;
using System.Windows;

namespace daltaRa.Common
{
    public class Pause
    {
        private static bool timerActive;
        
        public static void Seconds(int sec)
        {
            DateTime startTime = DateTime.Now;
            TimeSpan delayTime = new TimeSpan(0, 0, 0, sec);
            DateTime endTime = startTime.Add(delayTime);
            timerActive = true;
            do
            {
                // Zero or negative seconds exit after the first check, because the loop body runs
                // once.
                if (DateTime.Compare(DateTime.Now, endTime) >= 0)
                {
                    timerActive = false;
                }
            } while (timerActive == true);
        }
        public static void cancelPause() 
        {
            timerActive = false;
        }

    }
}
