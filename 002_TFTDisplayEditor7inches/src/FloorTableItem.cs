/*
 * Holds one floor row of the editor's floor table: floor name, description and image index, plus
 * the voice messages kept by SoundItemBase. The property setters clean the input, keep the
 * previous value in a backup property, signal the change and notify the main window. The SetValues
 * overloads load a row from a project file instead. The CSV overload parses the columns and passes
 * them to the string overload, which writes the fields directly, so no backups are taken and the
 * main window is not called.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Collections.ObjectModel;
using System.Windows.Controls;

namespace TFTDisplayEditor_7_inches
{
    public class FloorTableItem : SoundItemBase, INotifyPropertyChanged
    {
        private string m_FloorText;
        private string m_FloorDescription;
        private int m_FloorImageIndex;

        private ObservableCollection<string> m_ImageIndexes = new ObservableCollection<string>();

        public DataGrid RelatedGrid { get; set; }
        public DataGridRow RelatedGridRow { get; set; }

        /// <summary>
        /// フロア画像の数に対応できるように.
        /// </summary>
        public ObservableCollection<string> ImageIndexes
        {
            get { return m_ImageIndexes; }
        }

        /// <summary>
        /// フロア名が変更されたときに元に戻せるようにするための、変更前のフロア名.
        /// </summary>
        public string FloorTextBackupped { get; set; }

        /// <summary>
        /// フロア説明が変更されたときに戻しやすくするための、変更前のフロア説明文字列.<br></br>
        /// </summary>
        public string FloorDescriptionBackupped { get; set; }

        /// <summary>
        /// フロア名.<br></br>
        /// カンマが含まれていると自動的にセミコロンに変わる.
        /// </summary>
        public string FloorText
        {
            get { return this.m_FloorText; }
            set
            {
                // On the TFT28P resolution the name is first cut to two characters, so "12F"
                // becomes "12". _ClipFloorText then applies FloorTextMaxLen as well.
                if ((TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT28P") && (value.Length > 2))
                {
                    value = value.Substring(0, 2);
                }
                // The backup is taken before the new value is stored, so it holds only the value
                // from one step back.
                this.FloorTextBackupped = this.m_FloorText;
                // Commas become semicolons so the name cannot add a column when rows are stored
                // comma separated. The value must not be null, since Replace is called on it.
                this.m_FloorText = _ClipFloorText(value.Replace(',', ';'));
                this.OnSomeItemValueChanged();
                Global.AppMainWindow.FloorMessageChanged(this);
            }
        }

        /// <summary>
        /// フロア説明.<br></br>
        /// カンマが含まれていると自動的にセミコロンに変わる.
        /// </summary>
        public string FloorDescription
        {
            get { return this.m_FloorDescription; }
            set
            {
                this.FloorDescriptionBackupped = this.m_FloorDescription;
                // Double quotes become two single quotes, since SetValues strips quotes from the
                // description column.
                this.m_FloorDescription = value.Replace(',', ';').Replace("\"", "''");
                this.OnSomeItemValueChanged();
                Global.AppMainWindow.FloorDescriptionChanged(this);
            }
        }

        /// <summary>
        /// フロア画像.
        /// </summary>
        public int FloorImageIndex
        {
            get
            {
                return this.m_FloorImageIndex;
            }
            set
            {
                this.m_FloorImageIndex = value;
                this.OnSomeItemValueChanged();
                this.OnPropertyChanged(new PropertyChangedEventArgs("FloorImageIndex"));
                // FloorImageIndexDesc is derived from the index, so both notices are raised.
                this.OnPropertyChanged(new PropertyChangedEventArgs("FloorImageIndexDesc"));
            }
        }

        /// <summary>
        /// 画面に表示するための文字列.
        /// </summary>
        public string FloorImageIndexDesc
        {
            get
            {
                // Index 20 is shown as Global.NO_IMAGE_CAPTION; any other value, such as 3, is
                // shown as "3".
                if (this.FloorImageIndex == 20)
                {
                    return Global.NO_IMAGE_CAPTION;
                }
                return this.FloorImageIndex.ToString();
            }
            set
            {
                // The assigned value is ignored; setting this only repeats the change notice.
                this.OnPropertyChanged(new PropertyChangedEventArgs("FloorImageIndexDesc"));
            }
        }


        /// <summary>
        /// Fields are cleaned the same way as in the setters, but no notices are raised and no
        /// backups are taken. Voice slots 0 to 7 start empty.
        /// </summary>
        public FloorTableItem(string floorText, string floorDescription, int imageIndex)
        {
            this.m_FloorText = _ClipFloorText(floorText.Replace(',', ';'));
            this.m_FloorDescription = floorDescription.Replace(',', ';').Replace("\"", "''");
            this.m_FloorImageIndex = imageIndex;

            this.m_VoiceMessages[0] = "";
            this.m_VoiceMessages[1] = "";
            this.m_VoiceMessages[2] = "";
            this.m_VoiceMessages[3] = "";
            this.m_VoiceMessages[4] = "";
            this.m_VoiceMessages[5] = "";
            this.m_VoiceMessages[6] = "";
            this.m_VoiceMessages[7] = "";
        }

        /// <summary>
        /// FloorTextの長さが規定の長さを超えていたら切りそろえる.<br></br>
        /// </summary>
        private string _ClipFloorText(String floorText)
        {
            if (floorText != null)
            {
                // A null name is returned unchanged; longer names are cut to FloorTextMaxLen.
                if (floorText.Length > TFTDisplayEditor_7_inches.Properties.Settings.Default.FloorTextMaxLen)
                {
                    return floorText.Substring(0, (int)TFTDisplayEditor_7_inches.Properties.Settings.Default.FloorTextMaxLen);
                }
            }
            return floorText;
        }

        /// <summary>
        /// フロア名、フロア案内、フロア画像を.<br></br>
        /// 読み込んだファイルから設定する.
        /// </summary>
        public void SetValues(string floorText, string floorDescription, int imageIndex)
        {
            this.m_FloorText = _ClipFloorText(floorText.Replace(',', ';'));
            this.m_FloorDescription = floorDescription.Replace(',', ';').Replace("\"", "''");
            this.m_FloorImageIndex = imageIndex;
            // Any exception from OnSomeItemValueChanged is swallowed here. Notices follow for the
            // name and description only, not for the image.
            try { this.OnSomeItemValueChanged(); } catch { }
            this.OnPropertyChanged(new PropertyChangedEventArgs("FloorText"));
            this.OnPropertyChanged(new PropertyChangedEventArgs("FloorDescription"));
        }

        /// <summary>
        /// CSVで区切られている値を読み込んで設定.
        /// </summary>
        public void SetValues(String[] values, string projectFilePath, int thisItemIndex, int firstFloor)
        {
            string floorText = values[0];
            // values needs at least two elements, and int.Parse throws if the second is not an
            // integer.
            int imageIndex = int.Parse(values[1]);
            string floorDescription = "";

            if (values.Length > 2)
            {
                // Trim removes every leading and trailing double quote.
                floorDescription = values[2].Trim(new char[] { '"' });
            }

            this.SetValues(floorText, floorDescription, imageIndex);
            if ((TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT43P")
                && (Global.LoadedProjectVersion >= 6130))
            {
                // For TFT43P files of version 6130 or later the index is shifted. For example,
                // index 2 with firstFloor -1 becomes 2 + (-1) + 9 = 10.
                thisItemIndex += firstFloor + 9;
            }

            // Voice file columns are read starting at element 3.
            this.SetVoiceFiles(values, projectFilePath, 3, thisItemIndex);
        }
    }
}
