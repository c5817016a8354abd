/*
 * Declares the import operations, plus an enum of reasons for which a setting value can be
 * changed.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace daltaRa.BusinessLayer.Import
{
    public enum EnumSettingValueChangeReason { LimitError, ValueChangedWithDefault, ForcedUpdate }

    public interface IImportService
    {
        void ImportAll(bool cutoffEnabled);
        void ImportWorkflows();
        /// <summary>
        /// cutoffEnabled defaults to false here, while ImportAll requires the caller to pass it.
        /// </summary>
        void ImportSettings(bool cutoffEnabled=false);
        void ImportToolClasses();
        void DBDataValidation();
        Tuple<string, DataTable> CheckForSettingsChanges();
        IEnumerable<ImportServiceLogEvent> GetImportServiceLogEvents();
    }
}
