/*
 * Tests for makeListModule.Main, which reads a tab-separated config.txt in the current folder and
 * writes a list named after the entry's first field into the parent folder. Each test builds a
 * fresh site/build folder with MakeSite and runs the tool through RunMakeList. It then checks the
 * list lines and which files were copied into prev/ and, with names ending in an underscore, into
 * the parent folder.
 */
using System;
using System.IO;
using System.Text;
using Xunit;

namespace SyvoFen.Tests
{
    public class MakeListTests
    {
        // Runs makeList in a temp site/build folder and returns the lines of ../アプリ.txt.
        static string[] RunMakeList(string build)
        {
            // The working directory is shared by the whole process, so it is restored in finally
            // even if Main throws.
            string cwd = Directory.GetCurrentDirectory();
            Directory.SetCurrentDirectory(build);
            try { makeListModule.Main(); }
            finally { Directory.SetCurrentDirectory(cwd); }
            return File.ReadAllLines(Path.Combine(build, "../アプリ.txt"));
        }

        static string MakeSite()
        {
            // A GUID folder keeps runs apart, and the list lands in its "site" folder, one level
            // above build.
            string build = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "site", "build");
            Directory.CreateDirectory(Path.Combine(build, "prev"));
            // The entry names the list アプリ, then gives a base URL and the files; the test expects
            // "sub/x.txt|y.txt" to list x.txt's size and upload under sub/y.txt, and missing.txt
            // to produce no line.
            File.WriteAllText(Path.Combine(build, "config.txt"),
                "# 設定\nアプリ\thttp://example.test/dl/\ta.txt\ttool.dll\tsub/x.txt|y.txt\tmissing.txt\n",
                Encoding.GetEncoding("Shift_JIS"));
            File.WriteAllText(Path.Combine(build, "a.txt"), "hello");
            File.WriteAllText(Path.Combine(build, "x.txt"), "xyz");
            File.Copy(typeof(MakeListTests).Assembly.Location, Path.Combine(build, "tool.dll"));
            // A fixed write time makes the expected timestamps known in advance.
            foreach (string name in new[] { "a.txt", "x.txt", "tool.dll" })
                File.SetLastWriteTime(Path.Combine(build, name), new DateTime(2020, 1, 2, 3, 4, 5));
            return build;
        }

        [Fact]
        public void WritesTheListAndCopiesOnlyChangedFiles()
        {
            string build = MakeSite();
            // The DLL is a copy of the test assembly, so its size is read at run time rather than
            // fixed.
            long dllSize = new FileInfo(Path.Combine(build, "tool.dll")).Length;
            string[] expected = {
                "[update]",
                "a.txt\texample.test/dl/a.tx_\t2020/01/02 03:04:05\t5",
                "tool.dll\texample.test/dl/tool.dl_\t2020/01/02 13:57:10\t" + dllSize,
                "sub/y.txt\texample.test/dl/x.tx_\t2020/01/02 03:04:05\t3",
            };
            Assert.Equal(expected, RunMakeList(build));
            string[] uploads = { "../a.tx_", "../tool.dl_", "../x.tx_" };
            foreach (string name in new[] { "prev/a.txt", "prev/tool.dll", "prev/x.txt" })
                Assert.True(File.Exists(Path.Combine(build, name)), name);
            foreach (string name in uploads)
            {
                Assert.True(File.Exists(Path.Combine(build, name)), name);
                File.Delete(Path.Combine(build, name));
            }

            // A second run with unchanged files must write the same list but no new uploads,
            // because the prev/ copies still match.
            Assert.Equal(expected, RunMakeList(build));
            foreach (string name in uploads)
                Assert.False(File.Exists(Path.Combine(build, name)), name);
        }

        [Fact]
        public void CopiesAnUnversionedFileNewerThanItsPrevCopy()
        {
            string build = MakeSite();
            RunMakeList(build);
            File.Delete(Path.Combine(build, "../a.tx_"));
            // Making a.txt newer than its prev/ copy must trigger a fresh upload carrying the new
            // time.
            File.SetLastWriteTime(Path.Combine(build, "a.txt"), new DateTime(2021, 3, 4, 5, 6, 7));

            Assert.Equal("a.txt\texample.test/dl/a.tx_\t2021/03/04 05:06:07\t5", RunMakeList(build)[1]);
            Assert.Equal("hello", File.ReadAllText(Path.Combine(build, "../a.tx_")));
        }
    }
}
