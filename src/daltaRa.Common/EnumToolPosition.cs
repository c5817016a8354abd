namespace daltaRa.Common
{
    /// <summary>
    /// Where ToolCommands takes the tool. Asp and Disp go into the current object of a group to
    /// aspirate or dispense; the other names callers give them are the same positions. The rest
    /// are fixed places on the deck.
    /// </summary>
    public enum EnumToolPosition
    {
        Asp,
        Disp,
        Ready1,
        IntoWash,
        IntoWaste,
        SpeedSyringeTipWash,
        SOPort,
        ToolPark,
        Deck,

        Aspirate = Asp,
        AspirateGo = Asp,
        AtObjAspirate = Asp,
        START = Asp,
        Top = Asp,
        Slow = Asp,
        Needle = Asp,
        Home = Asp,
        OtherEnd = Asp,
        Wash = Asp,
        Default = Asp,
        Dispense = Disp,
        DispenseGo = Disp,
        AtObjDispense = Disp,
        StartDispense = Disp,
        MixAndDispense = Disp,
        BOTTOM = Disp,
        Bottom = Disp,
    }
}
