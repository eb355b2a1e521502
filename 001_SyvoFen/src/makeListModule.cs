/*
 * Builds list files from a tab-separated config read as Shift_JIS. In each config line, field 0
 * names the output list, field 1 is a URL prefix, and every later field is a file entry. Each file
 * is checked against its copy under ./prev, by version and size and otherwise by write time. When
 * it has changed, copyNewFile refreshes ./prev and puts a copy under the upload name in the parent
 * directory. Each list gets an "[update]" header and then one row per file with its listed path,
 * URL, date, time and size.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace SyvoFen {
    static class makeListModule
    {
        [STAThread()]
        public static void Main()
        {
            string updateDate;
            FileInfo currFile;
            FileInfo prevFile;
            string listedPath;
            string uploadName;
            string name;
            int i;
            string line;
            long fileSize;
            StreamReader configReader = null;
            try
            {
                configReader = new StreamReader("./config.txt", System.Text.Encoding.GetEncoding("Shift_JIS"));
                while (configReader.Peek() > -1)
                {
                    line = configReader.ReadLine();
                    // Lines that start with "#" and lines under three characters are skipped, so
                    // every processed line has at least field 0.
                    if (line.IndexOf( "#") != 0 && line.Length >= 3)
                    {
                        List<string> fields = new List<string>(line.Split('\t'));
                        Console.WriteLine(fields[0]);
                        // The list is written to the parent directory and replaced on each run,
                        // because the append flag is false.
                        StreamWriter outputStream = new StreamWriter("../" + fields[0] + ".txt", false);
                        outputStream.WriteLine("[update]");
                        // 相対パスのファイルを検索
                        for (i = 2; i <= fields.Count-1; i++)
                        {
                            // Backslashes become slashes so that LastIndexOf("/") below finds the
                            // last directory separator in either style.
                            fields[i] = fields[i].Replace("\\", "/");
                            try
                            {
                                // With "|" after the first character, the left part is the real
                                // path and the right part replaces the file name in the listed
                                // path: "bin/a.exe|b.exe" gives fields[i] "bin/a.exe" and
                                // listedPath "bin/b.exe".
                                if (0 < fields[i].IndexOf( "|"))
                                {
                                    string[] parts = fields[i].Split('|');
                                    fields[i] = parts[0];
                                    listedPath = fields[i].Substring(0, fields[i].LastIndexOf( "/") + 1) + parts[1];
                                }
                                else
                                {
                                    listedPath = "";
                                }

                                // Only the last segment is used, so "bin/a.exe" is looked up as
                                // "a.exe" in the working directory and in ./prev.
                                name = fields[i].Substring(fields[i].LastIndexOf( "/") + 1);
                                // The last character becomes an underscore, so "a.exe" uploads as
                                // "a.ex_". An empty name throws here, and the entry is skipped by
                                // the per-entry catch.
                                uploadName = name.Substring(0, name.Length - 1) + "_";

                                System.Diagnostics.FileVersionInfo curInfo = null;
                                System.Diagnostics.FileVersionInfo prevInfo = null;
                                try
                                {
                                    curInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(name);
                                }
                                catch (Exception)
                                {
                                    curInfo = null;
                                }
                                currFile = new System.IO.FileInfo(name);
                                // A missing current file throws here, which skips the whole row
                                // and only prints the message.
                                fileSize = currFile.Length;
                                try
                                {
                                    try
                                    {
                                        prevInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo( "./prev/" + name);
                                    }
                                    catch (Exception)
                                    {
                                        prevInfo = null;
                                    }
                                    prevFile = new System.IO.FileInfo( "./prev/" + name);
                                    // A file counts as changed when both version strings are
                                    // readable and differ, or when the sizes differ. A missing
                                    // ./prev copy makes prevFile.Length throw, and the catch below
                                    // then treats the file as new.
                                    if ((curInfo != null && prevInfo != null && ((curInfo.FileVersion ?? "") != (prevInfo.FileVersion ?? ""))) || currFile.Length != prevFile.Length)
                                    {
                                        updateDate = File.GetLastWriteTime(name).ToString("yyyy/MM/dd");
                                        copyNewFile(name, uploadName);
                                    }
                                    else
                                    {
                                        // If version and size match, an unversioned file falls
                                        // back to write times, and only a newer current file is
                                        // copied.
                                        if (curInfo == null || string.IsNullOrEmpty(curInfo.FileVersion))
                                        {
                                            if (DateTime.Compare(File.GetLastWriteTime("./prev/" + name), File.GetLastWriteTime(name)) < 0)
                                            {
                                                updateDate = File.GetLastWriteTime(name).ToString("yyyy/MM/dd");
                                                copyNewFile(name, uploadName);
                                            }
                                            else
                                            {
                                                updateDate = File.GetLastWriteTime("./prev/" + name).ToString("yyyy/MM/dd");
                                            }
                                        }
                                        else
                                        {
                                            // A versioned file with the same version and size
                                            // keeps the date of its ./prev copy.
                                            updateDate = File.GetLastWriteTime("./prev/" + name).ToString("yyyy/MM/dd");
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    updateDate = File.GetLastWriteTime(name).ToString("yyyy/MM/dd");
                                    copyNewFile(name, uploadName);
                                }
                                string updateTime = "";
                                try
                                {
                                    updateTime = string.Format("{0:00}", curInfo.FileMajorPart % 24) + ":" + (curInfo.FileMinorPart % 6).ToString() + (curInfo.FileBuildPart % 10).ToString() + ":" + string.Format("{0:00}", (curInfo.FilePrivatePart + curInfo.FilePrivatePart % 2) % 60);
                                }
                                catch (Exception)
                                {
                                }
                                // Falls back to the file's own write time for an unversioned file
                                // and whenever the stamp is not exactly eight characters, including
                                // the empty string left by a failed version read.
                                if (updateTime.Length != 8 || curInfo == null || string.IsNullOrEmpty(curInfo.FileVersion))
                                {
                                    updateTime = File.GetLastWriteTime(name).ToString("HH:mm:ss");
                                }
                                // Removing the scheme is written back into fields[1], and
                                // repeating it on later entries changes nothing.
                                fields[1] = fields[1].Replace( "http://", "").Replace( "https://", "");
                                if (listedPath == "")
                                {
                                    // Row columns are path, URL prefix plus upload name, date and
                                    // time joined by a space, and byte size.
                                    outputStream.WriteLine(string.Format("{0}\t{1}{2}\t{3} {4}\t{5}", fields[i], fields[1], uploadName, updateDate, updateTime, fileSize));
                                }
                                else
                                {
                                    outputStream.WriteLine(string.Format("{0}\t{1}{2}\t{3} {4}\t{5}", listedPath, fields[1], uploadName, updateDate, updateTime, fileSize));
                                }
                            }
                            catch (Exception ex)
                            {
                                Console.WriteLine(ex.Message);
                            }
                        }
                        outputStream.Close();
                    }
                }
            }
            catch (Exception)
            {
                // An error outside the per-entry catch prints only a blank line and stops reading
                // the remaining config lines. The finally block still closes the reader.
                Console.WriteLine();
            }
            finally
            {
                if (configReader != null)
                {
                    configReader.Close();
                }
            }
            Console.WriteLine("完了しました!");
        }

        /// <summary>
        /// The ./prev copy becomes the baseline for the next run's comparison, and the upload copy
        /// is what the list rows point to. Both copies overwrite existing files.
        /// </summary>
        private static void copyNewFile(string filename, string uploadName)
        {
            File.Copy("./" + filename, "./prev/" + filename, true);
            File.Copy("./" + filename, "../" + uploadName, true);
        }
    }
}
