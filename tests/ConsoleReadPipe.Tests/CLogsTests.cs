/*
 * Tests CLogs, which writes log lines into one file a day named Log_yyMMdd.txt in its work folder.
 * Each test makes a fresh folder under the temp path, so files left by earlier runs cannot change
 * the outcome.
 */
using System;
using System.IO;
using Xunit;

namespace ConsoleReadPipe.Tests
{
    public class CLogsTests
    {
        /// <summary>
        /// A GUID without dashes makes each name unique: clogs followed by 32 hex digits.
        /// </summary>
        static string NewFolder() => Path.Combine(Path.GetTempPath(), "clogs" + Guid.NewGuid().ToString("N"));

        static string DayFile(string folder, string suffix = "") =>
            Path.Combine(folder, "Log_" + DateTime.Now.ToString("yyMMdd") + suffix + ".txt");

        [Fact]
        public void AWorkFolderThatDoesNotExistIsMade()
        {
            string folder = Path.Combine(NewFolder(), "day", "logs");
            var log = new CLogs(folder, 0);
            Assert.True(Directory.Exists(folder));
            log.WriteLog("made");
            Assert.True(File.Exists(DayFile(folder)));
            string share = NewFolder();
            // The path is rewritten with backslashes and a leading backslash, share style. The
            // assertion expects the file to land in the local folder share/logs.
            new CLogs("\\" + share.Replace('/', '\\') + "\\logs", 0).WriteLog("on a share");
            Assert.True(File.Exists(DayFile(Path.Combine(share, "logs"))));
        }

        [Fact]
        public void PastMaxSizeOfFileTheNextFileTakesTheLines()
        {
            string folder = NewFolder();
            // With MaxSizeOfFile 20, the first line alone is over 20 bytes. The next WriteLog is
            // expected in Log_yyMMdd_1.txt, and FullFileName follows it.
            var log = new CLogs(folder, 0) { MaxSizeOfFile = 20 };
            log.WriteLog("a line longer than twenty bytes");
            log.WriteLog("second");
            Assert.Equal(DayFile(folder, "_1"), log.FullFileName);
            Assert.DoesNotContain("second", File.ReadAllText(DayFile(folder)));
            Assert.Contains("second", File.ReadAllText(DayFile(folder, "_1")));
        }

        [Fact]
        public void FilesOlderThanMaxDayHistoryAreDeleted()
        {
            string folder = NewFolder();
            var log = new CLogs(folder, 3);
            string old = Path.Combine(folder, "Log_000101.txt");
            string recent = Path.Combine(folder, "Log_000102.txt");
            File.WriteAllText(old, "old");
            File.WriteAllText(recent, "recent");
            // Write times of four and three days before today straddle a MaxDayHistory of 3: the
            // older file is to be deleted, and the one exactly three days old is kept.
            File.SetLastWriteTime(old, DateTime.Today.AddDays(-4));
            File.SetLastWriteTime(recent, DateTime.Today.AddDays(-3));
            log.WriteLog("today");
            Assert.False(File.Exists(old));
            Assert.True(File.Exists(recent));
            Assert.True(File.Exists(DayFile(folder)));
        }

        [Fact]
        public void PrintDateChoosesTheTimeField()
        {
            string folder = NewFolder();
            var log = new CLogs(folder, 0);
            log.WriteLog("dated", "Section", new[] { "o1", "o2" });
            log.PrintDate = false;
            log.WriteLog(@"plain C:\temp");
            string[] lines = File.ReadAllLines(DayFile(folder));
            // The first line may begin with a byte order mark. The dated form is the time in
            // brackets followed by " -- ", then text, section and each extra field, all separated
            // by tabs.
            Assert.Matches(@"^\[\d\d\.\d\d\.\d\d:\d\d\d -- \]\tdated\tSection\to1\to2$", lines[0].TrimStart('\uFEFF'));
            // With PrintDate off the time field is empty, and the absent section and extras still
            // leave their tabs. The line is therefore a tab, the text and two tabs.
            Assert.Equal("\tplain C:\\temp\t\t", lines[1]);
        }
    }
}
