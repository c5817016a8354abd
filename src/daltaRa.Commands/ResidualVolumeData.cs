/*
 * Bundles the task variables, the wash waste group and the prime-to group into one object so they
 * can be passed on together; the constructor only stores the three references.
 */
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Sampler;

namespace daltaRa.Commands
{
    public class ResidualVolumeData
    {
        public TaskVariables taskVariables;
        public wfDeckGroup washWasteGroup;
        public wfDeckGroup primeToGroup;

        public ResidualVolumeData(TaskVariables taskVariables, wfDeckGroup washWasteGroup, wfDeckGroup primeToGroup)
        {
            this.taskVariables = taskVariables;
            this.washWasteGroup = washWasteGroup;
            this.primeToGroup = primeToGroup;
        }
    }
}
