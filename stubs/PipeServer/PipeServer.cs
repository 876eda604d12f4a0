// Stand-in for the program that writes into the pipe that ConsoleReadPipe reads: it makes the
// named pipe, waits for the reader and sends it the lines of its standard input.
// Usage: mono PipeServer.exe <PipeName> < lines.txt
using System;
using System.IO;
using System.IO.Pipes;

namespace PipeServer
{
    static class Program
    {
        static void Main(string[] args)
        {
            using (var server = new NamedPipeServerStream(args[0], PipeDirection.Out))
            {
                server.WaitForConnection();
                var writer = new StreamWriter(server) { AutoFlush = true };
                string line;
                while ((line = Console.ReadLine()) != null)
                {
                    writer.WriteLine(line);
                }
            }
        }
    }
}
