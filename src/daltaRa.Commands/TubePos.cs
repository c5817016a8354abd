/*
 * Holds one tube location: its X and Y coordinates, its rack and its position within that rack.
 */
using daltaRa.Database;

namespace daltaRa.Commands
{
    public class TubePos
    {
        public float Xpos, Ypos;
        public DbRack rack;
        public int RackTubePos;

		public TubePos() { }
    }
}
