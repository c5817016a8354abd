#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;

#endregion

namespace daltaRa.Workflow
{
    /// <summary>
    /// Compares and lays out deck racks by position; the layout always has K_MAX_RACKS slots, and
    /// the scanned rack list is expected to hold at least that many entries.
    /// </summary>
    public class RacksDataModel : IDisposable
    {
        #region Constants

        public const int K_MAX_RACKS = 16;

        #endregion

        /// <summary>
        /// compares the given rack configuration against the installed rack configuration.
        /// </summary>
        /// <param name="src"></param>
        /// <returns>number of mismatches found </returns>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        public int CheckInstalledRacks(wfRacks src)
        {
            // Every position requested by the method is looked up in this one snapshot of the
            // scanned racks, so a single call sees a consistent deck.
            List<DbRack> racks = GetListOfScannedRacks();

            int mismatchesFound = 0;

            // Each requested rack adds at most one mismatch, because both failure branches
            // continue. For example, one empty position plus one wrong class gives 2.
            foreach (wfRack r in src)
            {
                DbRack racker = racks.Find(
                    delegate(DbRack c)
                    {
                        return c.Position == r.Position;
                    });

                // A position with no scanned rack counts as a mismatch, the same as a wrong class.
                if (racker == null)
                {
                    mismatchesFound++;
                    continue;
                }

                if (racker.ClassID != r.ClassID)
                {
                    mismatchesFound++;
                    continue;
                }
            }

            return mismatchesFound;
        }

        #region Protected methods

        /// <summary>
        /// dispose the data model
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// virtual dispose method
        /// </summary>
        /// <param name="disposing"> true to dispose </param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
            }
        }

        #endregion

        /// <summary>
        /// method to get the class IDs of the installed racks as a comma separated list
        /// </summary>
        /// <returns></returns>
        public string GetInstalledRacks()
        {
            List<DbRack> allRacks = GetListOfScannedRacks();
            List<string> classIDs = new List<string>();

            // Every slot starts as the literal text "null", so positions that get no rack still
            // appear in the output and the list always has K_MAX_RACKS entries.
            for (int i = 0; i < K_MAX_RACKS; i++)
            {
                classIDs.Add("null");
            }

            StringBuilder value = new StringBuilder();
            // Later racks overwrite the "#" marks of earlier ones, because this loop assigns in
            // index order.
            for (int i = 0; i < K_MAX_RACKS; i++)
            {
                // Indexes the scanned list directly, so the scan must return at least K_MAX_RACKS
                // racks or this line throws.
                DbRack rack = allRacks[i];

                // "0000" marks an empty position; such a slot keeps its "null" text.
                if (rack.ClassID != "0000")
                {
                    classIDs[i] = rack.ClassID;
                    // A rack that spans several positions marks the positions it covers with "#".
                    // For example, a MatSpan of 3 at slot 4 gives "id,#,#" at slots 4 to 6. A wide
                    // rack in the last slots would push i + j past the list and throw.
                    for (int j = 1; j < rack.RackClass.MatSpan; j++)
                    {
                        classIDs[i + j] = "#";
                    }
                }      
            }

            for (int i = 0; i < K_MAX_RACKS; i++)
            {
                // Puts a comma before every entry except the first, giving exactly 16
                // comma-separated values.
                if (value.Length != 0)
                {
                    value.Append(",");
                }
                value.AppendFormat("{0}", classIDs[i]);
            }
            return value.ToString();
        }

        /// <summary>
        /// method to get the list of scanned racks
        /// </summary>
        /// <returns></returns>
        public static List<DbRack> GetListOfScannedRacks()
        {
            return SysData.UofW.Racks.GetAll().ToList<DbRack>();
        }

        /// <summary>
        /// method to get the list of available racks for installing
        /// </summary>
        /// <returns></returns>
        public List<DbRackClass> GetListOfAvailableRacks()
        {
            return SysData.UofW.RackClasses.GetAll().ToList<DbRackClass>();
        }

        /// <summary>
        /// validate the tube groups racks before executing the tasks.
        /// </summary>
        public bool Validate(wfDeckGroup tubeGroup)
        {
            List<DbRack> racks = GetListOfScannedRacks();

            // StartRack and EndRack are 1-based, hence the -1. Only the upper bound is checked; a
            // zero or negative value passes.
            if ((tubeGroup.StartRack - 1) >= racks.Count ||
                (tubeGroup.StartRack >= 1 && racks[tubeGroup.StartRack - 1].ClassID == "0000"))
            {
                // empty position is selected
                return false;
            }

            if ((tubeGroup.EndRack - 1) >= racks.Count ||
                (tubeGroup.EndRack >= 1 && racks[tubeGroup.EndRack - 1].ClassID == "0000"))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// method to get the physical translation of current tube
        /// </summary>
        /// <param name="tg"></param>
        /// <param name="rackIndex"></param>
        /// <param name="tubeIndex"></param>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        private void GetPhysicalTranslation(wfDeckGroup tg,
                                            out int rackIndex, out int tubeIndex)
        {
            GetPhysicalTranslation(tg, tg.CurrentObjIndex,
                                   out rackIndex, out tubeIndex);
        }

        /// <summary>
        /// method to get the physical translation of current tube
        /// </summary>
        /// <param name="tg"></param>
        /// <param name="logicalTubeNumber"></param>
        /// <param name="rackIndex"></param>
        /// <param name="tubeIndex"></param>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        private void GetPhysicalTranslation(wfDeckGroup tg,
                                            int logicalTubeNumber,
                                            out int rackIndex, out int tubeIndex)
        {
            List<DbRack> racks = GetListOfScannedRacks();

            // StartPos and StartRack are 1-based; both become 0-based indexes here.
            tubeIndex = tg.StartPos - 1;
            rackIndex = tg.StartRack - 1;
            // Walks the group's objects in order from the start position. When a rack's object
            // count is used up, the walk moves on to position 0 of the next rack.
            for (int i = 0; i < tg.DeckObjects.Count; i++)
            {
                DbRack rack = racks[rackIndex];

                // The rollover check runs before the match check, so a logical number that lands
                // just past a rack's end maps to the next rack, not to an index outside the rack.
                if (tubeIndex >= rack.Objects.Count)
                {
                    tubeIndex = 0;
                    rackIndex++;
                }

                // If logicalTubeNumber is not below DeckObjects.Count, the loop finishes without
                // matching and returns the position just after the last object.
                if (i == logicalTubeNumber)
                {
                    break;
                }

                tubeIndex++;
            }
        }
    }
}
