/*
 * Carries one setting's name, its old and new values and versions, and the change reason.
 */
namespace daltaRa.BusinessLayer.Import
{
    public class ValueUpdatedSetting
    {
        public string SettingName { get; set; }
        public string OldValue { get; set; }
        public string NewValue { get; set; }
        public float OldVersion { get; set; }
        public float NewVersion { get; set; }
        public EnumSettingValueChangeReason Reason { get; set; }
    }
}
