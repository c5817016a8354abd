/*
 * Keeps one shared VolumeValidation instance, created on first read of Instance. Each read also
 * records this class as the active command. Assigning Instance disposes and drops the current
 * instance so that the next read builds a fresh one.
 */
using System.Runtime.CompilerServices;

using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Sampler;
using daltaRa.Database;
using daltaRa.Tasks.Common;


namespace daltaRa.VolumeValidation
{
    public class VolumeValidation : VolumeValidation_Base
    {

        #region SingletonImplementation

        static VolumeValidation m_instance;

        public VolumeValidation() { }

        public static VolumeValidation Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new VolumeValidation();
                }
                // This runs on every read, not just the first, so any caller fetching Instance
                // marks this command active.
                AppGlobals.MyActiveCommand = nameof(VolumeValidation);
                return m_instance;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // The assigned value is ignored; any assignment only disposes and clears the
                // existing instance.
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        #endregion

    }
}
