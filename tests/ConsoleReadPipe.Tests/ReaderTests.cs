/*
 * Runs the built ConsoleReadPipe.exe under mono as a child process and feeds it through named
 * pipes served by the tests. Serve makes the server end, waits for the reader to connect and
 * writes lines. Finish collects the reader's output and fails the test if the reader does not exit
 * in time. The cases are the usage text, printing and logging lines, giving up after the retries,
 * restoring the retry count after a good connection, and Ctrl+C.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Threading;
using Xunit;

namespace ConsoleReadPipe.Tests
{
    public class ReaderTests
    {
        /// <summary>
        /// From bin/&lt;configuration&gt;/&lt;framework&gt; of the test project, five levels up is
        /// the repository root. The parent folder's name, such as Debug, picks the matching build
        /// of the reader.
        /// </summary>
        static readonly string ExeFolder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            "../../../../../001_ConsoleReadPipe/src/bin", new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name, "net48"));

        static Process StartReader(string arguments, bool terminal = false)
        {
            string command = "mono " + Path.Combine(ExeFolder, "ConsoleReadPipe.exe") + " " + arguments;
            // With terminal true the reader runs inside script, which gives it a pseudo-terminal
            // so that a 0x03 byte written to its input acts as Ctrl+C. The -e flag passes on the
            // child's exit code, and /dev/null discards the typescript.
            var info = terminal
                ? new ProcessStartInfo("script", "-qfec \"" + command + "\" /dev/null")
                : new ProcessStartInfo("mono", Path.Combine(ExeFolder, "ConsoleReadPipe.exe") + " " + arguments);
            info.UseShellExecute = false;
            info.RedirectStandardInput = true;
            info.RedirectStandardOutput = true;
            var process = Process.Start(info);
            // Closing standard input at once leaves the reader no console input. In terminal mode
            // it stays open to carry the Ctrl+C.
            if (!terminal) process.StandardInput.Close();
            return process;
        }

        static string Finish(Process process, int seconds)
        {
            // Output is read asynchronously before waiting, so a full output pipe cannot block the
            // reader and with it the wait.
            var output = process.StandardOutput.ReadToEndAsync();
            bool ended = process.WaitForExit(seconds * 1000);
            if (!ended) process.Kill();
            Assert.True(ended, "the reader did not end: " + (output.Wait(5000) ? output.Result : ""));
            return output.Result;
        }

        static NamedPipeServerStream Serve(string pipe, params string[] lines)
        {
            var server = new NamedPipeServerStream(pipe, PipeDirection.Out);
            // A 30 second limit makes a reader that never connects fail the test instead of
            // hanging it.
            Assert.True(server.WaitForConnectionAsync().Wait(30000), "no reader connected to " + pipe);
            var writer = new StreamWriter(server) { AutoFlush = true };
            foreach (string line in lines) writer.WriteLine(line);
            return server;
        }

        /// <summary>
        /// Eight hex digits of a GUID give each test its own pipe, so parallel tests do not reach
        /// each other's servers.
        /// </summary>
        static string NewPipeName() => "crp" + Guid.NewGuid().ToString("N").Substring(0, 8);

        [Fact]
        public void WithoutArgumentsPrintsUsage()
        {
            string output = Finish(StartReader(""), 30);
            Assert.Contains("Usage: ConsoleReadPipe <ServerName> <PipeName> [OPTIONS]", output);
            Assert.Contains("RETRY        attemp times to connection,            default <10>", output);
        }

        [Theory]
        [InlineData("ONE")]
        [InlineData("CLOSE")]
        public void PrintsEachLineAndEndsWithTheServer(string option)
        {
            string pipe = NewPipeName();
            var reader = StartReader(". " + pipe + " " + option);
            // Disposing the server closes the pipe. With ONE or CLOSE the reader is expected to
            // exit then rather than reconnect.
            Serve(pipe, "first line", "second line").Dispose();
            string output = Finish(reader, 30);
            Assert.Contains("Connected to .", output);
            Assert.Contains("first line" + Environment.NewLine + "second line" + Environment.NewLine, output);
        }

        [Fact]
        public void LogWritesTheLinesIntoTheDayFileBesideTheExe()
        {
            string pipe = NewPipeName();
            var reader = StartReader(". " + pipe + " LOG CLOSE");
            Serve(pipe, "logged " + pipe).Dispose();
            Finish(reader, 30);
            string log = Path.Combine(ExeFolder, "Logs", "Log_" + DateTime.Now.ToString("yyMMdd") + ".txt");
            Assert.Contains("\tlogged " + pipe + "\t", File.ReadAllText(log));
        }

        [Fact]
        public void WithNoServerGivesUpAfterItsTries()
        {
            // With RETRY 1 the output should count down attempts 1 and 0 and print the
            // must-be-started message once per failed try, twice in all.
            string output = Finish(StartReader(". " + NewPipeName() + " RETRY 1 TIME 0.1"), 60);
            Assert.Contains("... Attemps 1", output);
            Assert.Contains("... Attemps 0", output);
            Assert.Equal(2, output.Split(new[] { "The Pipe server must be started" }, StringSplitOptions.None).Length - 1);
        }

        [Fact]
        public void AGoodConnectionRestoresTheTries()
        {
            string pipe = NewPipeName();
            var reader = StartReader(". " + pipe + " RETRY 1 TIME 0.1");
            // Each Serve waits for a fresh connection, so the reader must reconnect after every
            // close. Three connections are more than RETRY 1 allows unless each good one restores
            // the count.
            for (int i = 1; i <= 3; i++)
            {
                Serve(pipe, "connection " + i).Dispose();
            }
            var third = System.Threading.Tasks.Task.Run(() =>
            {
                string line;
                while ((line = reader.StandardOutput.ReadLine()) != null)
                    if (line.Contains("connection 3")) return true;
                return false;
            });
            bool printed = third.Wait(30000) && third.Result;
            // Killed rather than finished, because the reader goes on reconnecting.
            reader.Kill();
            reader.WaitForExit(10000);
            Assert.True(printed, "the reader did not print connection 3");
        }

        [Fact]
        public void CtrlCEndsTheReadingAndTheReconnecting()
        {
            string pipe = NewPipeName();
            var reader = StartReader(". " + pipe + " WAIT TIME 0.1", terminal: true);
            using (var server = Serve(pipe, "before"))
            {
                // The pause lets "before" be printed first. The server stays open, so only Ctrl+C
                // can end the reading.
                Thread.Sleep(1000);
                reader.StandardInput.Write("\u0003");
                reader.StandardInput.Flush();
                Assert.Contains("before", Finish(reader, 15));
            }
        }
    }
}
