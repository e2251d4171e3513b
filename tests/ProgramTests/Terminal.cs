using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace ProgramTests
{
    /// <summary>
    /// Runs a built program as a user does: under mono in a pseudo-terminal made by script(1), in a
    /// working folder of its own, reading what it prints and typing at it.
    /// </summary>
    public sealed class Terminal : IDisposable
    {
        readonly Process process;
        readonly StringBuilder output = new StringBuilder();
        readonly bool ownsFolder;
        public readonly string Folder;
        // Kept by Read: the cursor queries answered and when the program last printed or was answered.
        int answered;
        DateTime lastOutput;
        // The IP prompts answered so far.
        int prompts;

        /// <param name="folder">The working folder; a new empty one where null.</param>
        public Terminal(string program, string folder = null)
        {
            ownsFolder = folder == null;
            Folder = folder ?? Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program);
            var info = new ProcessStartInfo("script", "-qfec \"mono '" + exe + "'\" /dev/null")
            {
                WorkingDirectory = Folder,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
            };
            info.EnvironmentVariables["TERM"] = "xterm";
            process = Process.Start(info);
            new Thread(Read) { IsBackground = true }.Start();
        }

        // Mono's console asks the terminal where its cursor is and waits for the answer.
        const string CursorQuery = "\x1b[6n";

        void Read()
        {
            char[] buffer = new char[4096];
            int n;
            // The end of the last read, where a query split across two reads begins.
            string pending = "";
            while ((n = process.StandardOutput.Read(buffer, 0, buffer.Length)) > 0)
            {
                string chunk = new string(buffer, 0, n);
                lock (output)
                {
                    output.Append(chunk);
                    lastOutput = DateTime.Now;
                }
                string text = pending + chunk;
                for (int at = text.IndexOf(CursorQuery); at >= 0; at = text.IndexOf(CursorQuery, at + CursorQuery.Length))
                {
                    Type("\x1b[1;1R");
                    lock (output)
                    {
                        answered++;
                        lastOutput = DateTime.Now;
                    }
                }
                pending = text.Substring(Math.Max(0, text.Length - (CursorQuery.Length - 1)));
            }
        }

        public string Output
        {
            get { lock (output) { return output.ToString(); } }
        }

        /// <summary>Waits until the program has printed text; returns all it printed.</summary>
        public string WaitFor(string text, int seconds = 30)
        {
            return Until(printed => printed.Contains(text), "\"" + text + "\"", seconds);
        }

        /// <summary>Waits until done holds for what the program has printed; returns that.</summary>
        string Until(Func<string, bool> done, string what, int seconds)
        {
            DateTime deadline = DateTime.Now.AddSeconds(seconds);
            string text;
            while (!done(text = Output))
            {
                if (DateTime.Now > deadline)
                {
                    throw new TimeoutException("no " + what + " in:\n" + text);
                }
                Thread.Sleep(20);
            }
            return text;
        }

        public void Type(string keys)
        {
            lock (process)
            {
                process.StandardInput.Write(keys);
                process.StandardInput.Flush();
            }
        }

        /// <summary>
        /// Answers the next IP prompt once its ReadLine waits. Mono asks where the cursor is as
        /// ReadLine starts, and the first time also before that; keys typed before the last answer
        /// get mixed into it. So the keys wait until a query after the prompt and every query before
        /// have been answered, and the program has then been quiet for a while.
        /// </summary>
        public void EnterIP(string ip = "127.0.0.1")
        {
            prompts++;
            Until(text =>
            {
                string[] afterPrompts = text.Split(new[] { "Please Enter IP!!" }, StringSplitOptions.None);
                lock (output)
                {
                    return afterPrompts.Length > prompts && afterPrompts[prompts].Contains(CursorQuery)
                        && answered == Regex.Matches(text, Regex.Escape(CursorQuery)).Count
                        && DateTime.Now - lastOutput > TimeSpan.FromMilliseconds(250);
                }
            }, "IP prompt " + prompts + " waiting for input", 30);
            Type(ip + "\n");
        }

        /// <summary>The lines printed, without carriage returns and terminal control sequences.</summary>
        public string[] Lines()
        {
            return Regex.Split(Regex.Replace(Output, @"\x1b(\[[0-9;?]*[A-Za-z]|[=>])", ""), "\r*\n");
        }

        public void Dispose()
        {
            if (!process.HasExited)
            {
                Type("q");
                if (!process.WaitForExit(3000))
                {
                    process.Kill();
                }
            }
            if (ownsFolder)
            {
                Directory.Delete(Folder, true);
            }
        }
    }
}
