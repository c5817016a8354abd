namespace daltaRa.Accessories
{
    // AccessoryBase.AccCommand reaches an accessory class by its rack class ID, as
    // daltaRa.Accessories._<ID>, and the workflow names the vortex mixer that way too. These are
    // those names of the accessory classes: 7505 and 7506 the vortex mixers, 7712 the MS
    // interface, 7713 and 7723 to 7725 the solvent manifolds, 7716 and 7726 the probe dispensers,
    // 7717 the vacuum manifold, 7719 the disposal station, 7720 the temperature controller and
    // 7727 the magnetic stirrer.

    public class _7505 : VortexMixerAccessory
    {
        public _7505() { }
        public _7505(bool setDelegates) : base(setDelegates) { }
    }

    public class _7506 : VortexMixerAccessory { }

    public class _7712 : MSInterfaceAccessory
    {
    }

    public class _7713 : SolventManifoldAccessory { }
    public class _7723 : SolventManifoldAccessory { }
    public class _7724 : SolventManifoldAccessory { }
    public class _7725 : SolventManifoldAccessory { }

    public class _7716 : ProbeDispenserTask { }
    public class _7726 : ProbeDispenserTask { }

    public class _7717 : VacuumManifoldAccessory { }

    public class _7719 : DisposalStationAccessory { }

    public class _7720 : HeaterCoolerController { }

    public class _7727 : MagneticStirrerAccessory { }
}
