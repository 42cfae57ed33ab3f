// Stand-in for 7-Zip's console program 7za.exe, which the 7" export (Global.CompressFolderInTarBz2FileUse7zip)
// starts from the program's folder. It does only the two commands the export gives, with SharpZipLib, the
// library the program reads these archives back with:
//   a -ttar "<dir>\<name>.tar" "<item>"            adds a file under its bare name, or a folder (the argument
//                                                  ends in a backslash) with its contents as <folder>/...;
//                                                  the entries already in the .tar are kept
//   a -tbzip2 "<dir>\<name>.tar.bz2" "<dir>\<name>.tar"   writes the bzip2 of that file
using System;
using System.IO;
using ICSharpCode.SharpZipLib.BZip2;
using ICSharpCode.SharpZipLib.Tar;

namespace SevenZipStandIn
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 4 || args[0] != "a" || (args[1] != "-ttar" && args[1] != "-tbzip2"))
            {
                Console.Error.WriteLine("usage: 7za a -ttar <archive.tar> <file or folder\\> | 7za a -tbzip2 <archive.tar.bz2> <file>");
                return 7;
            }

            // A folder given as "<dir>\<folder>\" reaches Main with a trailing quote instead of the
            // closing one, as the backslash escapes it
            string archive = args[2];
            string item = args[3].TrimEnd('"');
            try
            {
                if (args[1] == "-tbzip2")
                {
                    using (FileStream input = File.OpenRead(item))
                    using (FileStream output = File.Create(archive))
                        BZip2.Compress(input, output, false, 9);
                }
                else
                    AddToTar(archive, item);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
                return 2;
            }
            return 0;
        }

        /// <summary>
        /// Writes the archive anew: the entries it already holds, then the item.
        /// </summary>
        static void AddToTar(string archive, string item)
        {
            string temp = archive + ".tmp";
            // Names are written byte for byte, as the program's reader takes them
            using (TarOutputStream tarOut = new TarOutputStream(File.Create(temp), null))
            {
                if (File.Exists(archive))
                {
                    using (TarInputStream tarIn = new TarInputStream(File.OpenRead(archive), null))
                    {
                        TarEntry entry;
                        while ((entry = tarIn.GetNextEntry()) != null)
                        {
                            tarOut.PutNextEntry(entry);
                            tarIn.CopyEntryContents(tarOut);
                            tarOut.CloseEntry();
                        }
                    }
                }

                string path = item.TrimEnd('\\', '/');
                if (Directory.Exists(path))
                    AddFolder(tarOut, path, Path.GetFileName(path));
                else
                    AddFile(tarOut, path, Path.GetFileName(path));
            }
            File.Delete(archive);
            File.Move(temp, archive);
        }

        static void AddFolder(TarOutputStream tarOut, string path, string name)
        {
            TarEntry entry = TarEntry.CreateTarEntry(name + "/");
            entry.TarHeader.TypeFlag = TarHeader.LF_DIR;
            entry.TarHeader.Mode = 493;     // 0755
            entry.ModTime = Directory.GetLastWriteTimeUtc(path);
            tarOut.PutNextEntry(entry);
            tarOut.CloseEntry();

            foreach (string dir in Directory.GetDirectories(path))
                AddFolder(tarOut, dir, name + "/" + Path.GetFileName(dir));
            foreach (string file in Directory.GetFiles(path))
                AddFile(tarOut, file, name + "/" + Path.GetFileName(file));
        }

        static void AddFile(TarOutputStream tarOut, string path, string name)
        {
            TarEntry entry = TarEntry.CreateTarEntry(name);
            entry.Size = new FileInfo(path).Length;
            entry.ModTime = File.GetLastWriteTimeUtc(path);
            tarOut.PutNextEntry(entry);
            using (FileStream input = File.OpenRead(path))
                input.CopyTo(tarOut);
            tarOut.CloseEntry();
        }
    }
}
