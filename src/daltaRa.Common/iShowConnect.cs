namespace daltaRa.Common.Interfaces_C
{
    /// <summary>
    /// A screen that shows the progress of connecting to the instrument (the main form the
    /// sampler reaches through AppGlobals.BaseForm).
    /// </summary>
    public interface iShowConnect
    {
        void Show_Connect(bool reconnect);
        void Show_ConnectMsg(string msg, int TimerTime = 5000);
        void Show_Locked(bool status);
    }
}
