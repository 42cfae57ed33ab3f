using System.Collections.Generic;
using System.IO;
using System.Text;

namespace LordaLia.Wpf.Controls
{
    /// <summary>
    /// The translated UI strings, looked up by key. Each language is a UTF-8 text file of
    /// KEY=value lines, Strings\Strings.{code}.txt under the given base directory.
    /// </summary>
    public class StringManager
    {
        private Dictionary<string, string> m_Strings = new Dictionary<string, string>();

        /// <summary>
        /// The same dictionary object for the whole life of the manager, so holders of it see
        /// every language loaded later.
        /// </summary>
        public Dictionary<string, string> Strings
        {
            get { return m_Strings; }
        }

        /// <summary>
        /// A missing key, or one with an empty value, reads as "???".
        /// </summary>
        public string this[string key]
        {
            get
            {
                string value;
                if (m_Strings.TryGetValue(key, out value) && !string.IsNullOrEmpty(value))
                    return value;
                return "???";
            }
        }

        /// <summary>
        /// Clears the dictionary and refills it from the file of the language, e.g. "EN".
        /// </summary>
        public void LoadStrings(string languageCode, string baseDirectory)
        {
            string path = Path.Combine(Path.Combine(baseDirectory, "Strings"), string.Format("Strings.{0}.txt", languageCode));
            string[] lines = File.ReadAllLines(path, Encoding.UTF8);

            m_Strings.Clear();
            foreach (string line in lines)
            {
                int separator = line.IndexOf('=');
                if (separator > 0)
                    m_Strings[line.Substring(0, separator).Trim()] = line.Substring(separator + 1);
            }
        }
    }
}
