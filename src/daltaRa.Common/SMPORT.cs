namespace daltaRa.Common
{
    /// <summary>
    /// Object type codes of the solvent manifold ports, as comma lists for IsType: needle (N),
    /// luer (L) and SPEed (S) ports, each input (I), output (O) or both (IO).
    /// </summary>
    public static class SMPORT
    {
        public static string GetNeedlePorts() { return _STR.Cat("NI_PORT", "NO_PORT", "NIO_PORT"); }
        public static string GetLuerPorts() { return _STR.Cat("LI_PORT", "LO_PORT", "LIO_PORT"); }
        public static string GetSPEedPorts() { return _STR.Cat("SI_PORT", "SO_PORT", "SIO_PORT"); }
        public static string GetAllPorts() { return _STR.Cat(GetNeedlePorts(), GetLuerPorts(), GetSPEedPorts()); }

        /// <summary>
        /// Ports that only take liquid in.
        /// </summary>
        public static string GetInputPorts() { return _STR.Cat("NI_PORT", "LI_PORT", "SI_PORT"); }

        /// <summary>
        /// Ports that only give liquid out.
        /// </summary>
        public static string GetOutputPorts() { return _STR.Cat("NO_PORT", "LO_PORT", "SO_PORT"); }

        public static string GetAllInputPorts() { return _STR.Cat(GetInputPorts(), "NIO_PORT", "LIO_PORT", "SIO_PORT"); }
        public static string GetAllOutputPorts() { return _STR.Cat(GetOutputPorts(), "NIO_PORT", "LIO_PORT", "SIO_PORT"); }
    }
}
