namespace daltaRa.Accessories
{
    // AccessoryBase.AccCommand reaches an accessory class by its rack class ID, as
    // daltaRa.Accessories._<ID>, and the workflow names the vortex mixer that way too. These are
    // those names of the accessory classes: 7505 the vortex mixer, 7712 the MS interface.

    public class _7505 : VortexMixerAccessory
    {
        public _7505() { }
        public _7505(bool setDelegates) : base(setDelegates) { }
    }

    public class _7712 : MSInterfaceAccessory
    {
    }
}
