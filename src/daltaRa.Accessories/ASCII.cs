namespace daltaRa.Accessories
{
    /// <summary>
    /// Control characters of the accessories' replies.
    /// </summary>
    public enum ASCII
    {
        EOT = 4
    }
}
