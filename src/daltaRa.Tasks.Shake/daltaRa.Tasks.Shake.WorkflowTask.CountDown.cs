using System;
using System.Threading;

using daltaRa.Tasks.Common;
using static daltaRa.Sampler.AccessoryRead;
using daltaRa.Commands;
using daltaRa.Common;

namespace daltaRa.Tasks.Shake
{
    public class CountDown
    {
        /// <summary>
        /// Standard Mode Countdown Method call
        /// </summary>
        public void RunStandardMode(int deviceDeckPosition, wfTaskBase task, MagneticStirrerComms msc)
        {
            //Var: Shake Duration
            int stirCountdown = task.Variables[EnumVarName.Std_Duration].IntegerValue;

            int prevCountdownSec;
            // Seconds are counted by spotting a change in the wall-clock second, not by adding up
            // the 40 ms sleeps. Only the tick compare below ends the loop, so a tick missed after
            // a stall only makes the shown number lag.
            int currCountdownSec = prevCountdownSec = DateTime.Now.Second;
            // A fixed end time in ticks keeps the run length tied to the system clock, however
            // long each pass of the loop takes.
            long stop = DateTime.Now.AddSeconds(stirCountdown).Ticks;

            string deckPos = Convert.ToString(deviceDeckPosition - 1);
            string rpm = task.Variables[EnumVarName.Std_Speed].Value;

            CommandBase.Graphic(EnumGraphicCommandID.ShakerCountDown, new string[] { "1", stirCountdown.ToString(), "1", deckPos, rpm });

            UpdateStandardCountdown(stirCountdown, deviceDeckPosition, task);

            while (true)
            {
                //Check system clock, if current time passes stir duration time,
                //break from while loop.  The stirCountdown is an absolute time count,
                //not sensitive to waking from sleep or responding to fast GC.Collection()
                //calls.  It relies solely on the system clock.
                currCountdownSec = DateTime.Now.Second;
                long curryTicks = DateTime.Now.Ticks;
                if (curryTicks >= stop)
                {
                    task.GraphicStatus(string.Format("Rack at Position {0} stirring complete.", deviceDeckPosition));
                    CommandBase.Graphic(EnumGraphicCommandID.ShakerCountDown, new string[] { "0", "0", "1", deckPos, rpm });
                    break;
                }

                if (currCountdownSec != prevCountdownSec)
                {
                    prevCountdownSec = currCountdownSec;
                    // Only the status text is held at 0. The graphic is sent the raw value, which
                    // can drop below 0 if the clock ticks once more before the end-time check.
                    stirCountdown--;

                    UpdateStandardCountdown((stirCountdown < 1 ? 0 : stirCountdown), deviceDeckPosition, task);

                    //Display the time left running
                    CommandBase.Graphic(EnumGraphicCommandID.ShakerCountDown, new string[] { "1", stirCountdown.ToString(), "1", deckPos, rpm });
                }

                // The flag is static on MagneticStirrerComms, so a failure raised from any stirrer
                // connection ends this run.
                if (MagneticStirrerComms.wasException)
                {
                    UpdateWorkflowRunDescriptionText(task, deviceDeckPosition, deckPos, rpm);
                    break;
                }

                Thread.Sleep(40);
            }

            // Reached on both normal completion and interruption, so the stirrer is always told to
            // stop.
            msc.Stop();
        } // RunStandardMode

        /// <summary>
        /// Update the standard mode countdown
        /// </summary>
        private void UpdateStandardCountdown(int countDown, int deviceDeckPosition, wfTaskBase task)
        {
            string format;

            format = string.Format("Stirring Rack {0} STD MODE: {1} ...",
                (CommandBase.ActiveRack == null ? deviceDeckPosition : (CommandBase.ActiveRack.Position + 1)), countDown);

            task.GraphicStatus(format);
        }

        /// <summary>
        /// Pulse Mode Countdown Method call
        /// </summary>
        public void RunPulseMode(int deviceDeckPosition, wfTaskBase task, MagneticStirrerComms msc)
        {
            // Time to run shaking
            int totalCountDown = task.Variables[EnumVarName.Pulse_Intervals_Time].IntegerValue;

            bool firstTime = true;
            do
            {
                // The first speed interval makes no SetRPM call here, so the stirrer must already
                // be at the interval speed when this method starts. Each later cycle sets the
                // speed again after the pause.
                if (firstTime)
                {
                    firstTime = false;
                    UpdatePulseCountdown(task.Variables[EnumVarName.Pulse_SP_Interval_Speed].Value, task.Variables[EnumVarName.Pulse_SP_Interval_Time].IntegerValue, ref totalCountDown, true, deviceDeckPosition, task, msc);
                }
                else
                {
                    msc.SetRPM(task.Variables[EnumVarName.Pulse_SP_Interval_Speed].StringValue);

                    UpdatePulseCountdown(task.Variables[EnumVarName.Pulse_SP_Interval_Speed].Value, task.Variables[EnumVarName.Pulse_SP_Interval_Time].IntegerValue, ref totalCountDown, true, deviceDeckPosition, task, msc);
                }

                // Skips the pause interval and its SetRPM call once the connection has failed.
                if (MagneticStirrerComms.wasException) { break; }

                //Pulse period
                msc.SetRPM(task.Variables[EnumVarName.Pulse_SP_Interval_Pulse].StringValue);

                UpdatePulseCountdown(task.Variables[EnumVarName.Pulse_SP_Interval_Pulse].Value, task.Variables[EnumVarName.Pulse_SP_Interval_Pause].IntegerValue, ref totalCountDown, false, deviceDeckPosition, task, msc);
            } while (!MagneticStirrerComms.wasException && totalCountDown > 0);

            msc.Stop();
        } // RunPulseMode

        /// <summary>
        /// Core pulse mode, a pulse interval run at a specified speed
        /// </summary>
        private void UpdatePulseCountdown(string rpm, int countDown, ref int totalTime, bool isPulseInterval, int deviceDeckPosition, wfTaskBase task, MagneticStirrerComms msc)
        {
            string deckPos = Convert.ToString(deviceDeckPosition - 1);

            // With a total pulse time of 0, every interval returns at once without showing
            // anything. The do-loop in RunPulseMode still ends, because totalCountDown is not
            // above 0.
            if (task.Variables[EnumVarName.Pulse_Intervals_Time].SingleValue == 0)
            {
                return;
            }

            int prevCountdownSec;
            int currCountdownSec = prevCountdownSec = DateTime.Now.Second;
            long stop = DateTime.Now.AddSeconds(countDown).Ticks;

            //Turn on the animation process, with the accurate motor speed
            CommandBase.Graphic(EnumGraphicCommandID.ShakerCountDown, new string[] { "1", countDown.ToString(), "1", deckPos, rpm });

            UpdatePulseCountdown(countDown, totalTime, isPulseInterval, task, deviceDeckPosition);

            while (true)
            {
                //Check system clock, if current time passes stir duration time,
                //break from while loop.  The stirDuration is an absolute time count,
                //not sensitive to waking from sleep or responding to fast GC.Collection()
                //calls.  It relies solely on the system clock.
                currCountdownSec = DateTime.Now.Second;
                long curryTicks = DateTime.Now.Ticks;
                // totalTime below 1 ends the interval early, so the last interval is cut short
                // when the overall time runs out.
                if (curryTicks >= stop || totalTime < 1)
                {
                    // Reaching here with totalTime still above 0 means only this interval is
                    // over, so control goes back to the loop in RunPulseMode. A total of 0 or
                    // less means the whole run is over and the completion status is shown.
                    if (totalTime > 0)
                    {
                        break;
                    }
                    else
                    {
                        task.GraphicStatus(string.Format("Rack at Position {0} stirring complete.", deviceDeckPosition));
                        CommandBase.Graphic(EnumGraphicCommandID.ShakerCountDown, new string[] { "0", "0", "1", deckPos, rpm });
                        return;
                    }
                }

                if (currCountdownSec != prevCountdownSec)
                {
                    totalTime--;
                    prevCountdownSec = currCountdownSec;

                    // The post-decrement tests the old value, so the status shows the new, lowered
                    // countDown. With countDown 1, the test sees 1 and the status shows 0.
                    UpdatePulseCountdown((countDown-- < 1 ? 0 : countDown), totalTime, isPulseInterval, task, deviceDeckPosition);

                    CommandBase.Graphic(EnumGraphicCommandID.ShakerCountDown, new string[] { "1", countDown.ToString(), "1", deckPos, rpm });
                }

                // If user stops the run, exit
                if (MagneticStirrerComms.wasException)
                {
                    UpdateWorkflowRunDescriptionText(task, deviceDeckPosition, deckPos, rpm);
                    break;
                }

                Thread.Sleep(40);
            }
        } // UpdatePulseCountdown

        /// <summary>
        /// Pulse mode update pulse interval countdown
        /// </summary>
        private void UpdatePulseCountdown(int countDown, int totalTime, bool isPulseInterval, wfTaskBase task, int deviceDeckPosition)
        {
            string interval = isPulseInterval ? " <  STD" : " <PULSE";
            // Placeholders are out of order: {3} is the total as hh:mm:ss, {1} the interval label
            // and {2} the interval seconds padded to five digits, for example 00042.
            string format = string.Format("Stirring Rack {0} PULSE MODE Total:{3} {1} {2:00000} ...>", deviceDeckPosition, interval, countDown, GetTotalTimeAsHMS(totalTime));

            task.GraphicStatus(format);
        }

        /// <summary>
        /// Update the run description when an exception occurs, probably engaged user stop request
        /// </summary>
        private void UpdateWorkflowRunDescriptionText(wfTaskBase task, int deviceDeckPosition, string deckPos, string rpm)
        {
            task.GraphicStatus(string.Format("Rack at Position {0} stirring interrupted!", deviceDeckPosition));
            CommandBase.Graphic(EnumGraphicCommandID.ShakerCountDown, new string[] { "0", "0", "1", deckPos, rpm });
        }

        /// <summary>
        /// Get the shaking total time in HMS
        /// </summary>
        private string GetTotalTimeAsHMS(int totalTime)
        {
            int convert = totalTime / 60 / 60;
            int hours = convert;

            // Integer division happens before the double conversion, so min is always a whole
            // number. For 3725 s this gives hours 1, minutes 62, reduced to 2 below, and seconds
            // 5.
            double min = (totalTime / 60);
            int minutes = Convert.ToInt32(min);

            double second = totalTime % 60;
            int seconds = Convert.ToInt32(second);

            if (min > 60) { minutes = minutes % 60; }

            if (minutes == 60) { minutes = 0; }

            // A negative total, which the pulse loop can reach, is shown as zeros.
            if (totalTime > -1) { return string.Format("{0:00}:{1:00}:{2:00}", hours, minutes, seconds); }

            return "00:00:00";
        }
    }
}
