namespace daltaRa.Common.Interfaces_C
{
    /// <summary>
    /// A screen that shows the deck (racks and tubes) through the main program's DeckDisplay:
    /// ds reports the value of a tube or rack drawn, and AddHandlers joins the tube buttons
    /// DeckDisplay draws to the screen's handlers.
    /// </summary>
    public interface iDS
    {
        int ds(object value);
        void AddHandlers(int rackindex, int tubeindex);
    }
}
