/*
 * Starts the CRM replacement once per test run under mono, passing it the port and the data
 * folder, and kills it when the domain exits or unloads. EnsureStarted returns only after the port
 * accepts a TCP connection.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;

namespace CrmSynchAddIn.Tests
{
    /// <summary>
    /// The CRM replacement (stubs/CrmServer) as the test run starts it: one process on the port the
    /// tests' App.config names, with the account alice/secret and a data folder of its own.
    /// </summary>
    internal static class CrmServerProcess
    {
        public const int Port = 18081;
        public static readonly string DataDir = Path.Combine(AddInHost.WorkDir, "crm");
        private static Process _process;

        public static void EnsureStarted()
        {
            // The static _process makes every later call return at once.
            if (_process != null)
                return;
            Directory.CreateDirectory(DataDir);
            // The accounts file is rewritten on each start, so the only account is the one the
            // tests log in with.
            File.WriteAllText(Path.Combine(DataDir, "accounts.txt"), "alice:secret\n");
            var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CrmServer.exe");
            _process = Process.Start(new ProcessStartInfo("mono", string.Format("\"{0}\" {1} \"{2}\"", exe, Port, DataDir))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true
            });
            // The server's output is redirected and read continuously so that it is drained.
            _process.OutputDataReceived += (s, e) => { };
            _process.BeginOutputReadLine();
            AppDomain.CurrentDomain.ProcessExit += (s, e) => { try { _process.Kill(); } catch { } };
            AppDomain.CurrentDomain.DomainUnload += (s, e) => { try { _process.Kill(); } catch { } };
            // It tries to connect up to 100 times, 100 ms apart, which is about 10 s, and then
            // gives up with an exception.
            for (int i = 0; i < 100; i++)
            {
                try
                {
                    using (new TcpClient("127.0.0.1", Port))
                        return;
                }
                catch (SocketException)
                {
                    Thread.Sleep(100);
                }
            }
            throw new InvalidOperationException("the CRM replacement did not start");
        }

        /// <summary>
        /// Returns the XML files in one kind's folder, or an empty array when that folder does not
        /// exist.
        /// </summary>
        public static string[] Files(string kind)
        {
            var dir = Path.Combine(DataDir, kind);
            return Directory.Exists(dir) ? Directory.GetFiles(dir, "*.xml") : new string[0];
        }
    }
}
