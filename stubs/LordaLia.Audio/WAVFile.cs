// Stand-in for the maker's separate audio library (LordaLia.Audio), which does not ship: only the
// WAV file reader the editor uses to learn the length of a voice file (its RIFF header).
using System.IO;
using System.Text;

namespace LordaLia.Audio.WaveLib.WavFile
{
    public class WAVFile
    {
        public enum WAVFileMode { READ }

        private FileStream m_Stream = null;

        public int BytesPerSec { get; private set; }
        public uint DataSizeBytes { get; private set; }

        /// <summary>
        /// Opens a RIFF/WAVE file and reads its "fmt " and "data" chunk headers; a file that is
        /// not a WAV file throws and is left closed.
        /// </summary>
        public void Open(string fileName, WAVFileMode mode)
        {
            Close();
            m_Stream = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read);
            try
            {
                BinaryReader reader = new BinaryReader(m_Stream);
                if (_ReadTag(reader) != "RIFF")
                    throw new InvalidDataException(string.Format("{0} is not a RIFF file", fileName));
                reader.ReadUInt32();
                if (_ReadTag(reader) != "WAVE")
                    throw new InvalidDataException(string.Format("{0} is not a WAVE file", fileName));

                bool fmtFound = false;
                while (m_Stream.Position + 8 <= m_Stream.Length)
                {
                    string chunkId = _ReadTag(reader);
                    uint chunkSize = reader.ReadUInt32();
                    if (chunkId == "fmt ")
                    {
                        // Format, channels and sample rate come before the byte rate.
                        m_Stream.Seek(8, SeekOrigin.Current);
                        BytesPerSec = reader.ReadInt32();
                        m_Stream.Seek(chunkSize - 12 + (chunkSize & 1), SeekOrigin.Current);
                        fmtFound = true;
                    }
                    else if (chunkId == "data")
                    {
                        if (!fmtFound)
                            throw new InvalidDataException(string.Format("{0} has no fmt chunk before its data", fileName));
                        DataSizeBytes = chunkSize;
                        return;
                    }
                    else
                        m_Stream.Seek(chunkSize + (chunkSize & 1), SeekOrigin.Current);
                }
                throw new InvalidDataException(string.Format("{0} has no data chunk", fileName));
            }
            catch
            {
                Close();
                throw;
            }
        }

        public void Close()
        {
            if (m_Stream != null)
            {
                m_Stream.Dispose();
                m_Stream = null;
            }
        }

        private static string _ReadTag(BinaryReader reader)
        {
            return Encoding.ASCII.GetString(reader.ReadBytes(4));
        }
    }
}
