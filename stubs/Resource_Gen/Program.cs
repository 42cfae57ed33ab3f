// Stand-in for the maker's resource packer Resource_Gen.exe, which the 4.3" export (Devices/TFT43.cs) starts
// from the program's folder to build ResN.bin. The device's format is not to be had: this writes a plain
// layout of its own. Command: -b -q -D "<folder>" "<file.bin>"
// The .bin holds the number of files, then for every file under the folder its name relative to the folder
// (with '/', a length-prefixed UTF-8 string), its length (Int32) and its bytes, little-endian.
using System;
using System.IO;
using System.Text;

namespace ResourceGenStandIn
{
    static class Program
    {
        static int Main(string[] args)
        {
            int folderArg = Array.IndexOf(args, "-D") + 1;
            if (folderArg < 1 || folderArg + 1 >= args.Length || !Directory.Exists(args[folderArg]))
            {
                Console.Error.WriteLine("usage: Resource_Gen -b -q -D <folder> <file.bin>");
                return 1;
            }

            string folder = Path.GetFullPath(args[folderArg]).TrimEnd('\\', '/');
            string[] files = Directory.GetFiles(folder, "*", SearchOption.AllDirectories);
            Array.Sort(files, StringComparer.Ordinal);
            using (BinaryWriter bin = new BinaryWriter(File.Create(args[folderArg + 1]), Encoding.UTF8))
            {
                bin.Write(files.Length);
                foreach (string file in files)
                {
                    byte[] content = File.ReadAllBytes(file);
                    bin.Write(file.Substring(folder.Length + 1).Replace('\\', '/'));
                    bin.Write(content.Length);
                    bin.Write(content);
                }
            }
            return 0;
        }
    }
}
