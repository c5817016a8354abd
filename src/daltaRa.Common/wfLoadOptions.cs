/*
 * Four distinct values; All equals FullLoad, NoStepsGroups equals HeaderAndTool.
 */
namespace daltaRa.Common
{
    public enum wfLoadOptions
    {
        FullLoad, HeaderOnly, HeaderAndTool,
        // Names the callers use
        GetWfData,
        All = FullLoad,
        NoStepsGroups = HeaderAndTool
    }
}
