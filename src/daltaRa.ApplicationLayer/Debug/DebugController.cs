/*
 * Routes plain, debug, info, warning, error and exception text to an injected IDebugService, along
 * with calling-method lookup and old-file cleanup; it keeps no state beyond the service reference.
 */
using System;
using daltaRa.BusinessLayer.Debug;

namespace daltaRa.ApplicationLayer.Debug
{
    public class DebugController
    {
        private readonly IDebugService _debugService;

        public DebugController(IDebugService debugService)
        {
            _debugService = debugService;
        }

        public void Write(string debugText)
        {
            _debugService.Write(debugText);
        }

        public void WriteDebug(string debugText)
        {
            _debugService.WriteDebug(debugText);
        }

        public void WriteDebugError(string debugText)
        {
            _debugService.WriteDebugError(debugText);
        }

        public void WriteException(string debugText)
        {
            _debugService.WriteException(debugText);
        }

        /// <summary>
        /// Overload taking an Exception rather than text; C# chooses by argument type, so passing a
        /// string selects the other WriteDebugError.
        /// </summary>
        public void WriteDebugError(Exception ex)
        {
            _debugService.WriteDebugError(ex);
        }

        public void WriteDebugInfo(string debugText)
        {
            _debugService.WriteDebugInfo(debugText);
        }

        public void WriteDebugWarning(string debugText)
        {
            _debugService.WriteDebugWarning(debugText);
        }

        public string GetCallingMethodName()
        {
            return _debugService.GetCallingMethodName();
        }

        /// <summary>
        /// afterNumOfDays is forwarded without any range check, so zero or negative values reach
        /// the service exactly as given.
        /// </summary>
        public void CleanUpOldFiles(int afterNumOfDays)
        {
            _debugService.CleanUpOldFiles(afterNumOfDays);
        }
    }
}
