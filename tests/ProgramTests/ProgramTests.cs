/*
 * Runs each built program through a Terminal as a user would, answering its IP prompts and typing
 * keys, then checks what it printed once the closing "Press 'Q' to quit program" appears. Scan
 * tests check exact read totals, the digital output echo, re-prompting and an error code. Trigger
 * tests check that nothing is read before the external signal or threshold. Logger tests check the
 * log listings, headers and rows read back, and that a listing skips logs of another type. Tests
 * run one after another so that each polling program gets the machine.
 */
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

// The programs poll in tight loops; run one at a time so that each gets the machine.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ProgramTests
{
    public static class Rows
    {
        /// <summary>The printed lines that are rows of columns values matching value.</summary>
        public static string[][] Of(Terminal t, int columns, string value)
        {
            // The pattern is value followed by columns - 1 repeats of a comma and value, anchored
            // at both ends, so with columns 4 and Float the line "1.95,0,-3E-05,2" matches but a
            // line with three or five values does not; value is used as a regex, not as literal
            // text.
            var row = new Regex("^" + value + "(," + value + "){" + (columns - 1) + "}$");
            return t.Lines().Where(l => row.IsMatch(l)).Select(l => l.Split(',')).ToArray();
        }

        /// <summary>
        /// Matches an optional minus, digits, an optional fraction and an optional upper-case E
        /// exponent, such as "-3E-05"; "+1" and a lower-case "e" do not match.
        /// </summary>
        public const string Float = @"-?\d+(\.\d+)?(E-?\d+)?";
    }

    public class ScanTests
    {
        [Fact]
        public void NSampleScanReadsTheTargetCount()
        {
            using (var t = new Terminal("AnalogInputfloatScanNSample.exe"))
            {
                t.EnterIP();
                t.WaitFor("Press 'Q' to quit program");
                // Checking Lines() rather than the raw output demands a whole line, so "AP total
                // read = 100000" would not pass.
                Assert.Contains("AP total read = 10000", t.Lines());
            }
        }

        [Fact]
        public void ScanIsReadWhenTheBufferHoldsExactlyTheTarget()
        {
            using (var t = new Terminal("PETAR400AIBuffreNSample.exe"))
            {
                t.EnterIP();
                string output = t.WaitFor("Press 'Q' to quit program");
                Assert.Contains("Module Name= ", output);
                Assert.Contains("AP total read = 10000", t.Lines());
            }
        }

        [Fact]
        public void DigitalOutputReadsBackWhatWasWritten()
        {
            using (var t = new Terminal("DigitalIO.exe"))
            {
                t.EnterIP();
                t.WaitFor("Read DI=0 , DO=0");
                t.Type("x");
                // The key makes the program write the outputs; the line printed next must read
                // back DO=3.
                Assert.Contains("Read DI=0 , DO=3", t.WaitFor("Press 'Q' to quit program"));
            }
        }

        [Fact]
        public void MalformedAddressIsAskedAgain()
        {
            using (var t = new Terminal("DigitalIO.exe"))
            {
                // Three parts is malformed; the second EnterIP then waits for the text after the
                // second IP prompt.
                t.EnterIP("127.0.0");
                t.WaitFor("Please enter the correct IP");
                t.EnterIP();
                Assert.Contains("Read DI=0 , DO=0", t.WaitFor("Read DI="));
            }
        }

        [Fact]
        public void AddressWithNoDeviceEndsInAnErrorCode()
        {
            using (var t = new Terminal("AnalogInputfloatScanNSample.exe"))
            {
                t.EnterIP("0.0.0.0");
                string output = t.WaitFor("Press 'Q' to quit program");
                // The unreachable address must end with this printed code and no read at all.
                Assert.Contains("Error code1 0x0001300a", output);
                Assert.DoesNotContain("AP total read", output);
            }
        }
    }

    public class TriggerTests
    {
        static void NothingUntilTheKeyTriggers(string program, string triggered, string read)
        {
            using (var t = new Terminal(program))
            {
                t.EnterIP();
                t.WaitFor("Press any key to trigger an external signal....");
                // Gives the program time to read if it wrongly started without the signal.
                Thread.Sleep(1500);
                Assert.DoesNotContain("AP total read", t.Output);
                t.Type("x");
                string output = t.WaitFor("Press 'Q' to quit program");
                Assert.Contains(triggered, output);
                Assert.Contains(read, t.Lines());
            }
        }

        [Fact]
        public void PreTriggerScanCompletesOnTheI7088Signal()
        {
            NothingUntilTheKeyTriggers("AIScanNSamplePreTrigger.exe", "The signal is triggered", "AP total read = 30000");
        }

        [Fact]
        public void ExternalClockScansOnTheI7088Pulses()
        {
            NothingUntilTheKeyTriggers("AnalogInputfloatExtCLK.exe", "The external CLK signal is triggered", "AP total read = 20000");
        }

        [Fact]
        public void ScanStartsWhereAI1FallsThroughTheThreshold()
        {
            using (var t = new Terminal("PETAR400AnalogThresholdTrigger.exe"))
            {
                t.EnterIP();
                t.WaitFor("Press 'Q' to quit program");
                Assert.Contains("AP total read = 4000", t.Lines());
                string[][] rows = Rows.Of(t, 4, Rows.Float);
                // Exactly 100 printed rows of four floats are expected.
                Assert.Equal(100, rows.Length);
                float ai1 = float.Parse(rows[0][1], CultureInfo.InvariantCulture);
                // The first row's second column is AI1, which must sit just under 2 where the
                // trigger fired.
                Assert.InRange(ai1, 1.9f, 2f);
            }
        }
    }

    public class LoggerTests
    {
        /// <summary>Runs 001, pressing keys until its logger has finished.</summary>
        static void RunSoftwareTriggerLog(Terminal t)
        {
            t.EnterIP();
            t.WaitFor("Press any key to continue.....");
            // At most 20 presses 500 ms apart, about ten seconds, stopping as soon as a read total
            // is printed.
            for (int i = 0; i < 20 && !t.Output.Contains("AP total read"); i++)
            {
                t.Type("x");
                Thread.Sleep(500);
            }
            t.WaitFor("Press 'Q' to quit program");
        }

        [Fact]
        public void RawCodeLogIsReadBack()
        {
            using (var t = new Terminal("AISoftwareTriggerLog.exe"))
            {
                RunSoftwareTriggerLog(t);
                Assert.Contains("AP total read = 8000", t.Lines());
                // Entry 0 of the listing must be a file inside this test's working folder.
                Assert.Contains("0 ==> " + t.Folder + "/", t.Output);
                Assert.Contains("Ch= 8,Gain= 0,", t.Output);
                Assert.Contains("Samplecount= 8000,", t.Output);
                // Five printed rows of eight five-digit raw codes.
                Assert.Equal(5, Rows.Of(t, 8, @"\d{5}").Length);
            }
        }

        [Fact]
        public void FloatLogIsReadBack()
        {
            using (var t = new Terminal("ET2217HAILog.exe"))
            {
                t.EnterIP();
                string output = t.WaitFor("Press 'Q' to quit program");
                Assert.Equal(8, Regex.Matches(output, @"\[ch\d\] Enable = 1 , Type = 4").Count);
                // Only a lower bound, at least 8000 samples, is checked here.
                Assert.True(int.Parse(Regex.Match(output, @"AP total read = (\d+)").Groups[1].Value) >= 8000);
                Assert.Contains("fileNum : 1", output);
                Assert.Equal(5, Rows.Of(t, 8, @"-?\d+\.\d{4}").Length);
            }
        }

        [Fact]
        public void ListingTakesOnlyTheLogsOfTheAskedType()
        {
            // Both programs share this folder; a Terminal given a folder does not delete it, so
            // the finally block does.
            string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
            try
            {
                using (var t = new Terminal("ET2217HAILog.exe", folder))
                {
                    t.EnterIP();
                    t.WaitFor("Press 'Q' to quit program");
                }
                using (var t = new Terminal("AISoftwareTriggerLog.exe", folder))
                {
                    RunSoftwareTriggerLog(t);
                    Assert.Equal(2, Directory.GetFiles(folder).Length);
                    // Two log files exist, yet the listing of 001 shows only one entry, of file
                    // type 0.
                    Assert.Single(t.Lines(), l => l.Contains(" ==> "));
                    Assert.Contains("Filetype= 0", t.Output);
                }
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }
    }
}
