using System;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace daltaRa.Common
{
    public class Sound
    {
        private static bool mSoundOn;
        public static bool SoundOn
        {
            get { return mSoundOn; }
            set { mSoundOn = value; }
        }
        public static void Beep(int frequency = 16000, int duration = 75)
        {
            // Beeps the speakers at the given frequency for the given duration,
            // if sound is turned on the system
            if (mSoundOn == true)
            {
                Console.Beep(frequency, duration);
            }

        }
        public static void Exception()
        {
            if (mSoundOn == true)
            {
                Console.Beep(20000, 100);
                Console.Beep(5000, 300);
                Console.Beep(10000, 100);
            }
        }

        public static void PlayWav(string FilePath)
        {
            if (mSoundOn == true)
            {
                System.Media.SoundPlayer player = new System.Media.SoundPlayer(FilePath);
                player.Play();
            }
        }

        /// <summary>
        /// Queues up Exclamation System Sound to play
        /// </summary>
        public static void PlaySystemSound_Exclamation()
        {
            if (mSoundOn == true)
            {
                System.Media.SystemSounds.Exclamation.Play();
            }
        }
        /// <summary>
        /// Queues up System Warning/Asterisk Sound to play
        /// </summary>
        public static void PlaySystemSound_Asterix()
        {
            if (mSoundOn == true)
            {
                System.Media.SystemSounds.Asterisk.Play();
            }
        }
        /// <summary>
        /// Queues up Cirtical Stop (hand) System Sound to play
        /// </summary>
        public static void PlaySystemSound_Hand()
        {

            if (mSoundOn == true)
            {
                System.Media.SystemSounds.Hand.Play();
            }
        }
        /// <summary>
        ///  Queues up System Question sound to play
        /// </summary>
        public static void PlaySystemSound_Question()
        {
            if (mSoundOn == true)
            {
                System.Media.SystemSounds.Question.Play();
            }
        }
    }
}
