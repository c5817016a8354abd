/*
 * Pairs two child tables keyed by child name, named for the parent's YES and NO states; the
 * constructor starts both empty, so neither is null unless reassigned.
 */
using System.Collections.Generic;

namespace daltaRa.Common.SettingsDependencies
{
    public class ChildSettings
    {
        public Dictionary<string, ChildSettingValue> ChildSettingValueWhenYES { get; set; }
        public Dictionary<string, ChildSettingValue> ChildSettingValueWhenNO { get; set; }

        public ChildSettings()
        {
            ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>();
            ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>();
        }
    }
}
