/*
 * Forwards workflow and full imports, settings-change checks and import-log retrieval to an
 * injected IImportService.
 */
using System.Data;
using System.Collections.Generic;
using System;
using daltaRa.BusinessLayer.Import;

namespace daltaRa.ApplicationLayer.Import
{
    public class ImportController
    {
        private readonly IImportService _importService;

        public ImportController(IImportService importService)
        {
            _importService = importService;
        }

        public void ImportWorkflows()
        {
            _importService.ImportWorkflows();
        }

        public void ImportAll(bool cutoffEnabled)
        {
            // Validation runs right after the full import, in that order, so DBDataValidation sees
            // the data just imported; if ImportAll throws, validation does not run.
            _importService.ImportAll(cutoffEnabled);
            _importService.DBDataValidation();
        }

        public Tuple<string, DataTable> CheckForSettingsChanges()
        {
            return _importService.CheckForSettingsChanges();
        }

        public IEnumerable<ImportServiceLogEvent> GetImportServiceLogEvents()
        {
            return _importService.GetImportServiceLogEvents();
        }
    }
}
