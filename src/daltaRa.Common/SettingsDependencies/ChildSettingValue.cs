/*
 * Holds one child entry of a dependency table: the effect type to apply to that child and a Locked
 * flag, both settable after construction.
 */
namespace daltaRa.Common.SettingsDependencies
{
    public class ChildSettingValue
    {
        public ChildSettingValueEffectType ValueEffectType { get; set; }
        public bool Locked { get; set; }

        public ChildSettingValue(ChildSettingValueEffectType valueEffectType, bool locked)
        {
            ValueEffectType = valueEffectType;
            Locked = locked;
        }
    }
}
