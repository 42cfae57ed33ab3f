using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.IO;
using System.Text;
using LordaLia.Forms;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// The service messages: a fixed list of messages (their captions set by
    /// MainWindow.UpdateServMsgCaptions) with a voice file per language. Saved in the
    /// [ServiceMessages] section of the project ("ServiceMessage0=EN,IT,...,CZ" per message) and
    /// exported to the SerMes folders of the export's vox folder.
    /// </summary>
    public class ClsServiceMessages
    {
        public delegate void SomeValueChangedDelegate(TargetDisplayParameter par);
        public event SomeValueChangedDelegate SomeValueChanged;

        public const string FILE_SECTION = "[ServiceMessages]";

        private ObservableCollection<ServiceMessage> m_Items = new ObservableCollection<ServiceMessage>();

        public ClsServiceMessages(int count)
        {
            Realloc(count);
        }

        public ObservableCollection<ServiceMessage> Items
        {
            get { return m_Items; }
        }

        /// <summary>
        /// Empties the list to count messages with no caption and no voice.
        /// </summary>
        public void Realloc(int count)
        {
            foreach (ServiceMessage item in m_Items)
                item.SomeItemValueChanged -= Item_SomeItemValueChanged;
            m_Items.Clear();

            for (int i = 0; i < count; i++)
            {
                ServiceMessage item = new ServiceMessage();
                item.SomeItemValueChanged += Item_SomeItemValueChanged;
                m_Items.Add(item);
            }
        }

        /// <summary>
        /// Reads the voice files from the [ServiceMessages] section; a missing section leaves the
        /// list as it is.
        /// </summary>
        public void Load(StringBuilder fileContent, string strPath)
        {
            NameValueCollection parameters = LordaLia.Drawing.DisplayRects.Utilities.Utilities.ReadProjectFileSection(fileContent, FILE_SECTION);
            if (parameters == null)
                return;

            for (int i = 0; i < m_Items.Count; i++)
            {
                string row = parameters[String.Format("ServiceMessage{0}", i)];
                if (row != null)
                    m_Items[i].SetVoiceFiles(row.Split(','), strPath, 0, i);
            }
        }

        public void Save(ref TextWriter f, string strPath)
        {
            f.WriteLine(FILE_SECTION);
            for (int i = 0; i < m_Items.Count; i++)
                f.WriteLine(String.Format("ServiceMessage{0}={1}", i, m_Items[i].VoiceFilesToSave(strPath)));
            f.WriteLine();
        }

        public int CountTotalWavsToExport()
        {
            int count = 0;
            foreach (ServiceMessage item in m_Items)
                count += item.CountVoiceFiles();
            return count;
        }

        /// <summary>
        /// Copies the voice files into the SerMes folders of the export's vox folder
        /// (path = ".../voxN/"), each named after its message.
        /// </summary>
        public void ExportWavs(string path, ITextLogger logger, bool overwrite)
        {
            for (int i = 0; i < m_Items.Count; i++)
                m_Items[i].ExportVoiceFiles(path, SoundItemBase.ExportedVoiceFileName(i), logger, overwrite);
        }

        private void Item_SomeItemValueChanged(object sender, EventArgs e)
        {
            if (SomeValueChanged != null)
                SomeValueChanged(null);
        }
    }
}
