using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.IO;
using System.Text;
using LordaLia.Forms;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// The floor table: one row per floor, from the first floor upwards, with the floor text, the
    /// floor image, the description and the voice files. It is saved in the [FloorTable] section of
    /// the project ("FirstFloor=-9", then "Floor0=text,image,"description",EN,IT,...,CZ" per row)
    /// and exported to the device's config file and vox folders.
    /// </summary>
    public class ClsFloorTable : INotifyPropertyChanged
    {
        public delegate void SomeValueChangedDelegate(TargetDisplayParameter par);
        public event SomeValueChangedDelegate SomeValueChanged;

        public event PropertyChangedEventHandler PropertyChanged;

        public const string FILE_SECTION = "[FloorTable]";

        // The lowest floor a device knows is -9 (the TFT43P floor voices are numbered from it);
        // the first floor goes from there up to the ground floor.
        public const int MIN_FIRST_FLOOR = -9;
        public const int MAX_FIRST_FLOOR = 0;

        private ObservableCollection<FloorTableItem> m_Items = new ObservableCollection<FloorTableItem>();
        private int m_FirstFloor;

        public ClsFloorTable(int count, int firstFloor)
        {
            Realloc(count, firstFloor);
        }

        /// <summary>
        /// The rows; row i is the floor FirstFloor + i.
        /// </summary>
        public ObservableCollection<FloorTableItem> Items
        {
            get { return m_Items; }
        }

        /// <summary>
        /// The number of the lowest floor, changed with the first floor spinner.
        /// </summary>
        public int FirstFloor
        {
            get { return m_FirstFloor; }
        }

        public bool IsIncreasable
        {
            get { return m_FirstFloor < MAX_FIRST_FLOOR; }
        }

        public bool IsDecreasable
        {
            get { return m_FirstFloor > MIN_FIRST_FLOOR; }
        }

        /// <summary>
        /// Empties the table to count rows from firstFloor, each showing its floor number with no
        /// image, description or voice.
        /// </summary>
        public void Realloc(int count, int firstFloor)
        {
            foreach (FloorTableItem item in m_Items)
                item.SomeItemValueChanged -= Item_SomeItemValueChanged;
            m_Items.Clear();

            m_FirstFloor = firstFloor;
            for (int i = 0; i < count; i++)
                m_Items.Add(_NewItem(firstFloor + i));

            _OnFirstFloorChanged();
        }

        /// <summary>
        /// Raises the first floor by one. With shiftItems (TFT43P, whose floors are numbered from
        /// -9 on the device) every floor keeps its row's contents, so the rows move up by one: the
        /// old lowest floor goes and a new top floor comes. Otherwise only the number changes.
        /// </summary>
        public void ShiftItemsForward(bool shiftItems)
        {
            m_FirstFloor++;
            if (shiftItems && m_Items.Count > 0)
            {
                m_Items[0].SomeItemValueChanged -= Item_SomeItemValueChanged;
                m_Items.RemoveAt(0);
                m_Items.Add(_NewItem(m_FirstFloor + m_Items.Count));
            }
            _OnFirstFloorChanged();
            _OnSomeValueChanged();
        }

        /// <summary>
        /// Lowers the first floor by one; with shiftItems the rows move down by one: the top floor
        /// goes and a new lowest floor comes.
        /// </summary>
        public void ShiftItemsBack(bool shiftItems)
        {
            m_FirstFloor--;
            if (shiftItems && m_Items.Count > 0)
            {
                m_Items[m_Items.Count - 1].SomeItemValueChanged -= Item_SomeItemValueChanged;
                m_Items.RemoveAt(m_Items.Count - 1);
                m_Items.Insert(0, _NewItem(m_FirstFloor));
            }
            _OnFirstFloorChanged();
            _OnSomeValueChanged();
        }

        /// <summary>
        /// Reads the [FloorTable] section; a missing section leaves the table as it is. Before
        /// version 6.1.1.0 the 7" rows had no description (oldProject): "text,image,EN,...".
        /// </summary>
        public void Load(StringBuilder fileContent, string strPath, bool oldProject)
        {
            NameValueCollection parameters = LordaLia.Drawing.DisplayRects.Utilities.Utilities.ReadProjectFileSection(fileContent, FILE_SECTION);
            if (parameters == null)
                return;

            int firstFloor;
            if (int.TryParse(parameters["FirstFloor"], out firstFloor))
                m_FirstFloor = firstFloor;

            for (int i = 0; i < m_Items.Count; i++)
            {
                string row = parameters[String.Format("Floor{0}", i)];
                if (row == null)
                    continue;

                List<string> values = new List<string>(row.Split(','));
                if (oldProject && values.Count > 2)
                    values.Insert(2, "");

                m_Items[i].SetValues(values.ToArray(), strPath, i, m_FirstFloor);
            }

            _OnFirstFloorChanged();
        }

        /// <summary>
        /// Writes the [FloorTable] section; the voice files go into the project's sounds folder,
        /// or are named in the export's vox folder when strPath is an export path ("%...").
        /// </summary>
        public void Save(ref TextWriter f, string strPath)
        {
            f.WriteLine(FILE_SECTION);
            f.WriteLine(String.Format("FirstFloor={0}", m_FirstFloor));
            for (int i = 0; i < m_Items.Count; i++)
            {
                FloorTableItem item = m_Items[i];
                f.WriteLine(String.Format("Floor{0}={1},{2},\"{3}\",{4}", i, item.FloorText, item.FloorImageIndex,
                    item.FloorDescription, item.VoiceFilesToSave(strPath)));
            }
            f.WriteLine();
        }

        /// <summary>
        /// Writes the floor table section of the device's config file: the first floor and, per
        /// floor, its text, image and description and, with exportVoices, its voice file per
        /// language as ExportWavs names it.
        /// </summary>
        public void WriteConfig(ref TextWriter f, bool exportVoices)
        {
            f.WriteLine(FILE_SECTION);
            f.WriteLine(String.Format("ID_FirstFloor={0}", m_FirstFloor));
            f.WriteLine(String.Format("ID_FloorsCount={0}", m_Items.Count));
            for (int i = 0; i < m_Items.Count; i++)
            {
                FloorTableItem item = m_Items[i];
                f.WriteLine(String.Format("ID_FloorText_{0}={1}", i, item.FloorText));
                f.WriteLine(String.Format("ID_FloorImage_{0}={1}", i, item.FloorImageIndex));
                f.WriteLine(String.Format("ID_FloorDescription_{0}={1}", i, item.FloorDescription));
                if (exportVoices)
                {
                    for (int lang = 0; lang < item.VoiceMessages.Length; lang++)
                    {
                        if (item.VoiceMessages[lang] != "")
                            f.WriteLine(String.Format("ID_FloorVoice_{0}_{1}={2}/{3}", Global.Languages[lang], i,
                                Global.VoxFolders[lang], SoundItemBase.ExportedVoiceFileName(_ExportIndex(i))));
                    }
                }
            }
            f.WriteLine();
        }

        public int CountTotalWavsToExport()
        {
            int count = 0;
            foreach (FloorTableItem item in m_Items)
                count += item.CountVoiceFiles();
            return count;
        }

        /// <summary>
        /// Copies the voice files into the language folders of the export's vox folder
        /// (path = ".../voxN/"), each named after its floor.
        /// </summary>
        public void ExportWavs(string path, ITextLogger logger, bool overwrite)
        {
            for (int i = 0; i < m_Items.Count; i++)
                m_Items[i].ExportVoiceFiles(path, SoundItemBase.ExportedVoiceFileName(_ExportIndex(i)), logger, overwrite);
        }

        // The TFT43P device numbers the floors from -9 (see FloorTableItem.SetValues), the others
        // by row.
        private int _ExportIndex(int row)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
                return row + m_FirstFloor - MIN_FIRST_FLOOR;
            return row;
        }

        private FloorTableItem _NewItem(int floor)
        {
            FloorTableItem item = new FloorTableItem(floor.ToString(), "", 20);
            item.SomeItemValueChanged += Item_SomeItemValueChanged;
            return item;
        }

        private void Item_SomeItemValueChanged(object sender, EventArgs e)
        {
            _OnSomeValueChanged();
        }

        private void _OnSomeValueChanged()
        {
            if (SomeValueChanged != null)
                SomeValueChanged(null);
        }

        private void _OnFirstFloorChanged()
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs("FirstFloor"));
        }
    }
}
