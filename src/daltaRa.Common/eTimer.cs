/*
 * Blocks the calling thread by spinning on a Stopwatch until the requested milliseconds have
 * passed. Before any wait of 1000 ms or more, it first writes the command log to its CSV file.
 */
using daltaRa.Common.CommandLogs;
using System.Diagnostics;

namespace daltaRa.Common
{
    public class eTimer
    {
        Stopwatch sw = new Stopwatch();
        private CommandLogsService _commandLogsService = new CommandLogsService();

        public void eSleep(int milliseconds)
        {
            if (milliseconds >= 1000)
            {
                _commandLogsService.WriteToCommandLogsCSVFile(false);
            }

            sw.Restart();
            do
            {
                //Loop for Control Safe
            }
            while (sw.ElapsedMilliseconds <= milliseconds);

            sw.Stop();
        }
    }
}
