/*
 * A message carrying seven sampler coordinate values. It is tagged with the SamplerPosition ID so
 * it can pass through wfMessageRouter.FireMessage like other messages, but its inherited ToString
 * shows none of the coordinates.
 */
using daltaRa.Common;

namespace daltaRa.Common
{
    public class wfSamplerPositionEventArgs : wfMessageEventArgs
    {
        #region Constructors
        public wfSamplerPositionEventArgs()
        {
            this.MessageID = EnumMessageID.SamplerPosition;
        }
        #endregion

        #region Properties
        public double F { get; set; }
        public double PF { get; set; }
        public double P { get; set; }
        public double R { get; set; }
        public double X { get; set; }
        public double Y { get; set; }
        public double Z { get; set; }
        #endregion
    }
}
