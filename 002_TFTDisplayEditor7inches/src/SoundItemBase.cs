using System;
using System.ComponentModel;
using System.IO;
using LordaLia.Forms;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// The voice files of one row of the floor table or of the service messages, one per voice
    /// language in the order of Global.Languages ("EN", "IT", "FR", "DE", "RU", "ES", "PT", "CZ").
    /// Each entry is the path of the file's copy in the repository's Audio folder, "" when none.
    /// Projects keep them in "&lt;name&gt;_sounds/&lt;vox folder&gt;/", exports in "voxN/&lt;vox folder&gt;/",
    /// so that Global.LoadAudioFile maps both to "Audio/&lt;vox folder&gt;/" in the repository.
    /// </summary>
    public class SoundItemBase : INotifyPropertyChanged
    {
        protected string[] m_VoiceMessages = new string[] { "", "", "", "", "", "", "", "" };

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raised when the user changes a value of the row; the table forwards it as its own
        /// SomeValueChanged.
        /// </summary>
        public event EventHandler SomeItemValueChanged;

        /// <summary>
        /// The voice files, indexed like Global.Languages.
        /// </summary>
        public string[] VoiceMessages
        {
            get { return m_VoiceMessages; }
        }

        /// <summary>
        /// The repository folder the voice files are copied to.
        /// </summary>
        public static string AudioRepositoryPath
        {
            get { return String.Format("{0}Audio/", Global.AppRepository); }
        }

        /// <summary>
        /// The folder of a language's voice files, relative to the project's sounds folder, to the
        /// export's vox folder and to the repository's Audio folder ("/voxen/" for English).
        /// </summary>
        protected virtual string VoiceFolder(int langIndex)
        {
            return String.Format("/{0}/", Global.VoxFolders[langIndex]);
        }

        /// <summary>
        /// The name a voice file of the row at this index gets in the export.
        /// </summary>
        public static string ExportedVoiceFileName(int index)
        {
            return String.Format("{0}.wav", index);
        }

        protected void OnSomeItemValueChanged()
        {
            if (SomeItemValueChanged != null)
                SomeItemValueChanged(this, EventArgs.Empty);
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, e);
        }

        /// <summary>
        /// Tells the bindings that every property of the row may have changed.
        /// </summary>
        public void RaiseOnPropertiesChanged()
        {
            OnPropertyChanged(new PropertyChangedEventArgs(string.Empty));
        }

        /// <summary>
        /// Sets the voice files from a row of the project file: values[firstColumn] is the English
        /// one, followed by the other languages; a missing or empty value clears the language.
        /// Each file is copied into the repository; index names the file in an exported project.
        /// </summary>
        public void SetVoiceFiles(string[] values, string projectFilePath, int firstColumn, int index)
        {
            for (int i = 0; i < m_VoiceMessages.Length; i++)
            {
                string relativePath = "";
                if (values.Length > firstColumn + i)
                    relativePath = values[firstColumn + i].Trim();

                if (relativePath == "")
                    m_VoiceMessages[i] = "";
                else
                    m_VoiceMessages[i] = Global.LoadAudioFile(relativePath, projectFilePath, AudioRepositoryPath,
                        Global.Languages[i], ExportedVoiceFileName(index));
            }
            OnPropertyChanged(new PropertyChangedEventArgs("VoiceMessages"));
        }

        /// <summary>
        /// The voice file of the language column ("EN" ... "CZ"), "" when none.
        /// </summary>
        public string GetVoiceFile(string columnHeader)
        {
            int langIndex = Array.IndexOf(Global.Languages, columnHeader);
            if (langIndex < 0)
                return "";
            return m_VoiceMessages[langIndex];
        }

        /// <summary>
        /// Lets the user pick a WAV file for the language column and copies it into the
        /// repository. Returns false when the dialog is cancelled.
        /// </summary>
        public bool SelectVoiceFile(string columnHeader, out string selectedFilePath)
        {
            selectedFilePath = "";
            int langIndex = Array.IndexOf(Global.Languages, columnHeader);
            if (langIndex < 0)
                return false;

            Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog();
            dlg.Filter = "WAV (*.wav)|*.wav";
            dlg.CheckFileExists = true;
            if (dlg.ShowDialog() != true)
                return false;

            string destPath = String.Format("{0}{1}{2}", AudioRepositoryPath, VoiceFolder(langIndex).TrimStart('/'), Path.GetFileName(dlg.FileName));
            Directory.CreateDirectory(Path.GetDirectoryName(destPath));
            if (Path.GetFullPath(destPath) != Path.GetFullPath(dlg.FileName))
                File.Copy(dlg.FileName, destPath, true);

            m_VoiceMessages[langIndex] = destPath;
            OnSomeItemValueChanged();
            OnPropertyChanged(new PropertyChangedEventArgs("VoiceMessages"));

            selectedFilePath = destPath;
            return true;
        }

        public void RemoveVoiceFile(string columnHeader)
        {
            int langIndex = Array.IndexOf(Global.Languages, columnHeader);
            if (langIndex < 0 || m_VoiceMessages[langIndex] == "")
                return;

            m_VoiceMessages[langIndex] = "";
            OnSomeItemValueChanged();
            OnPropertyChanged(new PropertyChangedEventArgs("VoiceMessages"));
        }

        /// <summary>
        /// The voice files as the project file keeps them, comma separated. For a project file the
        /// files are copied into its sounds folder; for the project written into an export
        /// ("%...%/sysN/..." paths) they are named in the export's voxN folder.
        /// </summary>
        internal string VoiceFilesToSave(string projectFilePath)
        {
            string[] paths = new string[m_VoiceMessages.Length];
            for (int i = 0; i < m_VoiceMessages.Length; i++)
            {
                if (m_VoiceMessages[i] == "")
                    paths[i] = "";
                else if (projectFilePath.StartsWith("%"))
                    paths[i] = String.Format("/vox{0}{1}{2}", _ExportedProjectNumber(projectFilePath), VoiceFolder(i), Path.GetFileName(m_VoiceMessages[i]));
                else
                    paths[i] = Global.BackupAudioFile(m_VoiceMessages[i], projectFilePath, VoiceFolder(i));
            }
            return String.Join(",", paths);
        }

        internal int CountVoiceFiles()
        {
            int count = 0;
            foreach (string voice in m_VoiceMessages)
                if (voice != "")
                    count++;
            return count;
        }

        /// <summary>
        /// Copies the voice files into the language folders under voxPath, named exportedName.
        /// </summary>
        internal void ExportVoiceFiles(string voxPath, string exportedName, ITextLogger logger, bool overwrite)
        {
            for (int i = 0; i < m_VoiceMessages.Length; i++)
            {
                if (m_VoiceMessages[i] == "")
                    continue;

                string destPath = String.Format("{0}{1}{2}", voxPath.TrimEnd('/', '\\'), VoiceFolder(i), exportedName);
                try
                {
                    File.Copy(m_VoiceMessages[i], destPath, overwrite);
                    logger.Log(String.Format("\tVoice = \"{0}\" => \"{1}\"\r", m_VoiceMessages[i].Replace("/", "\\"), destPath.Replace("/", "\\")));
                }
                catch (Exception ex)
                {
                    logger.Log(String.Format("\t << ERROR >> => a problem occurred exporting {0}: {1}\n", m_VoiceMessages[i], ex.Message));
                }
                logger.IncrementProgress(1);
            }
        }

        // "N" of the "/sysN/" folder in an export path, "" for the unnumbered project.
        private static string _ExportedProjectNumber(string exportPath)
        {
            int start = exportPath.IndexOf("/sys");
            if (start < 0)
                return "";
            start += "/sys".Length;
            int end = exportPath.IndexOf('/', start);
            if (end < 0)
                return "";
            return exportPath.Substring(start, end - start);
        }
    }
}
