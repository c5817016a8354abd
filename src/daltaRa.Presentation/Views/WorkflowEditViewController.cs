/*
 * Edit-view controller that adds no members of its own to WorkflowDataModel; its constructor only
 * passes the data context to the base.
 */
using System.Runtime.CompilerServices;

using daltaRa.Database;
using daltaRa.Presentation.DataModels;
using daltaRa.Tasks.Common;
using daltaRa.Workflow;

namespace daltaRa.Presentation.Views
{
    public class WorkflowEditViewController : WorkflowDataModel
    {
        public WorkflowEditViewController(DbDataContext dataContext) : base(dataContext)
        {
        }
    }
}
