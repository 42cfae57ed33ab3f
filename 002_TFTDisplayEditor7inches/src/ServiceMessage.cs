using System;
using System.ComponentModel;
using System.Windows.Controls;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// A row of the service messages grid: the caption of a message the device can speak ("Going
    /// up", "Out of service", ...) and its voice file per language. The captions come from the
    /// language strings (MainWindow.UpdateServMsgCaptions); only the voice files are saved.
    /// </summary>
    public class ServiceMessage : SoundItemBase, INotifyPropertyChanged
    {
        private string m_Description = "";

        public DataGrid RelatedGrid { get; set; }
        public DataGridRow RelatedGridRow { get; set; }

        public string Description
        {
            get { return m_Description; }
        }

        /// <summary>
        /// Sets the caption shown in the grid.
        /// </summary>
        public void SetValues(string description)
        {
            m_Description = description;
            this.OnPropertyChanged(new PropertyChangedEventArgs("Description"));
        }

        /// <summary>
        /// Service message voices live in the SerMes subfolder of each language folder.
        /// </summary>
        protected override string VoiceFolder(int langIndex)
        {
            return String.Format("{0}SerMes/", base.VoiceFolder(langIndex));
        }
    }
}
