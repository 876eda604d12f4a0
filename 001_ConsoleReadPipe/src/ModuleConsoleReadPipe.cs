/*
 * Connects to a named pipe on a given server, echoes each line it reads to the console and, with
 * the LOG option, also appends it through a shared CLogs instance. Main reads the server, pipe
 * name and options from the command line, then loops: connect with a ten-second timeout, read
 * until the stream ends, and decide from the CLOSE, ONE, RETRY and TIME settings whether to wait
 * and try again. ExitPipe, the Ctrl+C handler, shares the static reader and the ExitPipeCheck flag
 * with Main.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.IO.Pipes;
using System.Threading;

namespace ConsoleReadPipe
{
    [StandardModule]
    internal sealed class ModuleConsoleReadPipe
    {
        static NamedPipeClientStream Pipe;
        static StreamReader sr;

        static byte[] buffer = new byte[1025];
        static bool ExitPipeCheck = false;

        static bool CloseApplication = false;
        static bool ReconnectPipe = true;

        /// <summary>
        /// Counts down across reconnect cycles; a successful connection sets it back to
        /// MaxConnection, so only consecutive failed tries stop the loop.
        /// </summary>
        static int RetryConnection = 10;
        /// <summary>
        /// Wait between connection attempts, in milliseconds.
        /// </summary>
        static int ReconnectionTime = 2000;
        static int MaxConnection = RetryConnection;

        static bool SaveToFile = false;
        /// <summary>
        /// An empty folder and zero days mean logs go to the default Logs folder and no old files
        /// are removed.
        /// </summary>
        static CLogs log = new CLogs("", 0);

        [STAThread]
        public static void Main()
        {
            // Ctrl+C is cancelled so the process is not killed; it sets ExitPipeCheck and closes the
            // reader, which ends the reading and the reconnecting.
            Console.CancelKeyPress += new ConsoleCancelEventHandler(ExitPipe);
            string parametros = Interaction.Command();

            // Token 0 is the server, token 1 the pipe name, and options start at token 2. With
            // fewer than two tokens, including an empty command line, which splits into one empty
            // token, the usage text is shown.
            string[] ArgumentList = parametros.Split(' ');

            if (ArgumentList.Length > 1)
            {
                // Options are matched case-insensitively and may come in any order; a later one
                // wins, so "ONE WAIT" leaves reconnection on.
                for (int ii = 2; ii < ArgumentList.Length; ii++)
                {
                    string subargumento = ArgumentList[ii].Trim().ToUpper();

                    switch (subargumento)
                    {
                        case "CLOSE":
                            {
                                CloseApplication = true;
                                break;
                            }

                        case "WAIT":
                            {
                                ReconnectPipe = true;
                                break;
                            }

                        case "ONE":
                            {
                                ReconnectPipe = false;
                                break;
                            }

                        case "LOG":
                            {
                                SaveToFile = true;
                                break;
                            }

                        case "RETRY":
                        case "TIME":
                            {
                                // The value is the next token; the loop visits it again as an
                                // option, where it matches nothing unless it is itself an option
                                // word. A trailing RETRY or TIME without a value is ignored.
                                if (ii + 1 < ArgumentList.Length)
                                {
                                    string optionValue = ArgumentList[ii + 1];
                                    switch (subargumento)
                                    {
                                        case "RETRY":
                                            {
                                                RetryConnection = Conversions.ToInteger(optionValue);
                                                MaxConnection = RetryConnection;
                                                break;
                                            }

                                        case "TIME":
                                            {
                                                // TIME is given in seconds and may be fractional:
                                                // "1.5" becomes 1500 ms; checked makes an
                                                // out-of-range result throw.
                                                ReconnectionTime = checked((int)Math.Round(Conversions.ToDouble(optionValue) * 1000d));

                                                break;
                                            }
                                    }
                                }

                                break;
                            }
                    }
                }
                do
                {
                    using (var pipe = new NamedPipeClientStream(ArgumentList[0], ArgumentList[1], PipeDirection.In, PipeOptions.Asynchronous))
                    {
                        if (ReconnectPipe)

                        {
                            Console.WriteLine("Attempting to connect to pipe \\\\{0}\\{1} ... Attemps {2}", ArgumentList[0], ArgumentList[1], RetryConnection);
                        }
                        else
                        {
                            Console.WriteLine("Attempting to connect to pipe \\\\{0}\\{1} ...", ArgumentList[0], ArgumentList[1]);
                        }

                        try
                        {

                            // Waits up to 10 seconds; a timeout or any other failure lands in the
                            // catch below, and the loop goes on to the retry decision.
                            pipe.Connect(10000);

                            sr = new StreamReader(pipe);

                            Console.WriteLine("Connected to {0}", ArgumentList[0]);
                            RetryConnection = MaxConnection;

                            // Display the read text to the console

                            while (!ExitPipeCheck)
                            {

                                // ReadLine returns null at the end of the stream; that prints an
                                // empty line but is not logged.
                                string line = sr.ReadLine();

                                Console.WriteLine(line);

                                if (SaveToFile && line != null)
                                {
                                    log.WriteLog(line);
                                }

                                // EndOfStream blocks until more data arrives or the pipe closes, so
                                // the loop ends when the server goes away, or when Ctrl+C closes the
                                // reader.
                                if (sr.EndOfStream)
                                {
                                    break;
                                }
                            }

                            Console.WriteLine("Connected to pipe.");

                            pipe.Close();

                        }
                        catch (Exception)
                        {

                            Console.WriteLine("The Pipe server must be started in order to send data to it.");

                        }

                    }

                    // Retry trace with RETRY 3 and no server: attempts run with the counter at 3,
                    // 2, 1 and 0, sleeping after the first three, so four attempts in all before
                    // ReconnectPipe is cleared. CLOSE ends after the first session whatever the
                    // counter, and ONE skips both retry branches.
                    if (CloseApplication)
                    {
                        ReconnectPipe = false;
                    }

                    else
                    if (ReconnectPipe & RetryConnection > 0)
                    {
                        Thread.Sleep(ReconnectionTime);
                        RetryConnection -= 1;
                    }
                    else if (ReconnectPipe & RetryConnection <= 0)
                    {
                        ReconnectPipe = false;
                    }
                } while (ReconnectPipe && !ExitPipeCheck);
            }

            else
            {
                Console.WriteLine("Usage: ConsoleReadPipe <ServerName> <PipeName> [OPTIONS]");
                Console.WriteLine("OPTIONS");
                Console.WriteLine("CLOSE        Close Application on lost connection,  default <{0}>", CloseApplication);
                Console.WriteLine("WAIT         try reconnection on lost connection,   default <{0}>", ReconnectPipe);
                Console.WriteLine("ONE          stop reconnection on lost connection,  default <{0}>", ReconnectPipe);
                Console.WriteLine("RETRY        attemp times to connection,            default <{0}>", RetryConnection);
                Console.WriteLine("TIME         wait time to reconnection,             default <{0}>", ReconnectionTime);
                Console.WriteLine("LOG          Save Logs to File txt,                 default <{0}>", SaveToFile);
                // Waits for Enter before exiting.
                Console.ReadLine();
            }
        }


        /// <summary>
        /// The null check covers Ctrl+C pressed before any connection has created a reader.
        /// </summary>
        static void ExitPipe(object sender, ConsoleCancelEventArgs args)
        {

            args.Cancel = true;
            ExitPipeCheck = true;
            sr?.Close();


        }
    }
}
