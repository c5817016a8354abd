namespace daltaRa.Common
{
    /// <summary>
    /// What an interaction hands to its IInteractionHandler.
    /// </summary>
    public class InteractionOutput
    {
    }
}
