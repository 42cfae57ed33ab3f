using System;
using System.Media;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace TFTDisplayEditor_7_inches.Audio
{
    /// <summary>
    /// Plays the voice WAV files of the floor table and of the service messages, one at a time.
    /// </summary>
    public static class AudioUtilities
    {
        private static SoundPlayer m_Player = null;

        /// <summary>
        /// The file opened by OpenWaveFile, "" when none is open.
        /// </summary>
        public static string PlayingFilePath { get; private set; } = "";

        /// <summary>
        /// Opens a WAV file and returns the wave to pass to PlayWave; the wave opened before is
        /// closed.
        /// </summary>
        public static object OpenWaveFile(string filePath)
        {
            CloseWaveFile();

            m_Player = new SoundPlayer(filePath);
            m_Player.Load();
            PlayingFilePath = filePath;

            return m_Player;
        }

        /// <summary>
        /// Starts the wave and a timer of the given length, kept in the button's Tag, that shows
        /// the time elapsed each second; when the length is over, onStop is called with the button
        /// as sender, as if playback had been stopped.
        /// </summary>
        public static void PlayWave(Button button, RoutedEventHandler onStop, int milliseconds, object wave)
        {
            SoundPlayer player = wave as SoundPlayer;
            if (player == null)
                return;

            player.Play();
            Global.AppMainWindow.AppendTimeElapsedToStatusLabel(0);

            int secondsElapsed = 0;
            DispatcherTimer timer = new DispatcherTimer();
            timer.Interval = TimeSpan.FromSeconds(1);
            timer.Tick += delegate(object sender, EventArgs e)
            {
                secondsElapsed++;
                if (secondsElapsed * 1000 < milliseconds)
                {
                    Global.AppMainWindow.AppendTimeElapsedToStatusLabel(secondsElapsed);
                    return;
                }
                timer.Stop();
                if (onStop != null)
                    onStop(button, new RoutedEventArgs());
            };
            button.Tag = timer;
            timer.Start();
        }

        public static void StopWave()
        {
            if (m_Player != null)
                m_Player.Stop();
        }

        public static void CloseWaveFile()
        {
            if (m_Player != null)
            {
                m_Player.Stop();
                m_Player.Dispose();
                m_Player = null;
            }
            PlayingFilePath = "";
        }
    }
}
