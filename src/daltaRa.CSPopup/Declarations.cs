namespace daltaRa.CSPopup
{
    /// <summary>
    /// The popup kit's share of the program's Declarations: the help button that was last pressed
    /// in help mode, or whose help flashing has just ended.
    /// </summary>
    public static class Declarations
    {
        public static but_IndentedRound ActiveHelpBut_New;
    }
}
