/*
 * Prompts for a valid IPv4 address, opens an HSDAQ device at that address, configures a
 * software-triggered analog-input scan and logs samples to files in the current directory. Then it
 * reads those files back and prints each file's scan settings, per-channel gain and offset, file
 * and sample info, and the first 40 raw values. All device calls share the handle `system`; it is
 * released only after logging stops. Step 2 needs no device and works from `workpath` alone. Each
 * log file handle is opened by index and closed before the next index is opened.
 */
using System;
using System.Threading;
using HSDAQNet;
using Microsoft.VisualBasic.CompilerServices;

namespace AI_SoftwareTrigger_Log
{
    internal static class Module1
    {
        public static bool IsIP(string ip)
        {
            return System.Text.RegularExpressions.Regex.IsMatch(ip, "^((2[0-4]\\d|25[0-5]|[01]?\\d\\d?)\\.){3}(2[0-4]\\d|25[0-5]|[01]?\\d\\d?)$");
        }

        [STAThread]
        public static void Main()
        {
            // `dataCnt` and `j` serve as ref outputs for gain and offset in both steps. `j` is
            // also the channel index in step 2.
            UInt16 dataCnt = 0;
            IntPtr system;

            // These are the requested scan settings. `HS_GetAIScanParam` overwrites them by ref
            // with what the device reports, and `targetCnt` is used again in step 2 to size the
            // data buffer.
            Int16 chCnt = 8;
            Int16 gain = 0;
            Int16 triggerMode = 0;
            Int32 sampleRate = 1000;
            UInt32 targetCnt = 8000;
            Int16 dataTransMethod = 0;
            Int16 autoRun = 0;

            // There is one slot per channel, 0–7, matching the fixed loop bound below rather than
            // `chCnt` as read back.
            UInt16[] LogFileChGain = new UInt16[8];
            Int16[] LogFileChOffset = new Int16[8];

            Int16 Ch;
            Int16 Gain;
            Int16 TriggerMode;
            Int32 SampleRate;
            Int16 DataTransMethod;
            Int16 Offset;
            // These are filled by each status poll and compared in the logging loop.
            UInt32 TTotal = 0;
            bool ok = false;
            UInt32 Loggingstatus = 0;

            string workpath;
            int i;
            Int16 j = 0;
            // The current directory is where the logger writes and where step 2 searches for log
            // files.
            workpath = System.IO.Directory.GetCurrentDirectory();
            bool Ret;
            IntPtr logFile;
            string IP = "";
            bool IPFixed = false;
            bool LoggingFlag = false;

            while (!ok)
            {
                Console.WriteLine("Please Enter IP!!");
                IP = Console.ReadLine();
                IPFixed = IsIP(IP);

                if (IPFixed == false)
                {
                    Console.WriteLine("Please enter the correct IP");
                }
                else
                {
                    ok = true;
                    Thread.Sleep(100);
                }
            }

            system = Sys.HS_Device_Create(IP);

            Console.WriteLine("HSDAQ SDK Ver= " + Sys.GetSDKVersion().ToString());
            Console.WriteLine("ET7H16 Firmware Ver= " + Sys.GetFirmwareVersion(system).ToString());

            // --- Step1 Data Logger START ---
            //****************************************************************
            // Function for setting AIScan parameters
            // triggerMode 0 => Soft Trigger
            //****************************************************************
            Ret = HSIO.HS_SetAIScanParam(system, chCnt, gain, triggerMode, sampleRate, targetCnt, dataTransMethod, autoRun);
            HSIO.HS_GetAIScanParam(system, ref chCnt, ref gain, ref triggerMode, ref sampleRate, ref targetCnt, ref dataTransMethod, ref autoRun);
            Console.WriteLine("Ch=" + Conversions.ToString(chCnt) + ",Gain=" + Conversions.ToString(gain) + ",TrigMode=" + Conversions.ToString(triggerMode) + ",sampleRate=" + Conversions.ToString(sampleRate) + ",targetCnt=" + Conversions.ToString(targetCnt));
            //****************************************************************
            // Read Gain and Offset for Info.
            //****************************************************************
            i = 0;
            // Every channel is queried with the same `gain` code. The per-channel values arrive
            // through the reused ref variables and are copied into the arrays.
            while (i <= 7)
            {
                Config.HS_ReadGainOffset(system, i, gain, ref dataCnt, ref j);
                LogFileChGain[i] = dataCnt;
                LogFileChOffset[i] = j;

                Console.WriteLine("[ch" + Conversions.ToString(i) + "]Gain = " + Conversions.ToString(LogFileChGain[i]) + " , Offset = " + Conversions.ToString(LogFileChOffset[i]));
                i = i + 1;
            }

            //****************************************************************
            // Function for setting Data logger START
            //****************************************************************

            Console.WriteLine("Press any key to continue.....");

            // `Ret` still holds the result of `HS_SetAIScanParam`, because the gain and offset
            // reads do not assign it. If that call failed, the device is released without ever
            // starting the logger.
            if (Ret == false)
            {
                Console.WriteLine("Error code1 0x" + ErrHandling.GetLastError().ToString("x8"));
                Sys.HS_Device_Release(system);
            }
            else
            {
                // If the start fails, only the error is printed, and control still enters the
                // polling loop.
                Ret = DATALOG.HS_StartLogger(system, workpath, 2, 0);
                if (Ret == false)
                {
                    Console.WriteLine("Error code2 0x" + ErrHandling.GetLastError().ToString("x8"));
                }

                while (LoggingFlag == false)
                {
                    // The loop ends when `TTotal` has reached `targetCnt` and `Loggingstatus >> 7`
                    // equals exactly 1. That requires bit 7 set and every higher bit clear: 0x80
                    // gives 1 and passes, while 0x180 gives 3 and fails. The `&` evaluates both
                    // operands.
                    Ret = HSIO.HS_GetTotalSamplingStatus(system, ref TTotal, ref Loggingstatus);

                    if (Ret == false)
                    {
                        Console.WriteLine("Error code3 0x" + ErrHandling.GetLastError().ToString("x8"));
                    }
                    else if (TTotal >= targetCnt & (Loggingstatus >> 7) == 1) // Check all data will logging in file
                    {
                        Console.WriteLine("\r\n" + "AP total read = " + TTotal.ToString() + "\r\n");
                        Thread.Sleep(10);
                        break;
                    }

                    // `ReadKey` blocks, so the status is polled once per key press. Q leaves the
                    // loop, and any other key triggers another poll.
                    ConsoleKeyInfo ConsoleInput = Console.ReadKey(true);
                    if (ConsoleInput.Key == ConsoleKey.Q)
                    {
                        break;
                    }
                }

                // The logger is stopped before the handle is released, since `HS_StopLogger` still
                // uses `system`.
                DATALOG.HS_StopLogger(system);
                Thread.Sleep(10);
                Sys.HS_Device_Release(system);
            }

            // --- Step1 Data Logger END---

            // --- Step2 File Operation START---

            Ch = 0;
            Gain = 0;
            TriggerMode = 0;
            SampleRate = 0;
            DataTransMethod = 0;
            Offset = 0;

            Console.WriteLine("Waiting for search .....");
            //****************************************************************
            // Recall Log File INFO
            //****************************************************************
            int FileCount = DATALOG.HS_GetAllLogFiles(workpath, 0);

            // A count of zero or less skips the loop entirely and prints "No File!!".
            if (FileCount > 0)
            {
                for (i = 0; i <= FileCount - 1; i++)
                {
                    // `workpath` is passed by ref and printed after the call, so the line shows
                    // whatever the call leaves in it. The next iteration passes that value back
                    // in.
                    logFile = DATALOG.HS_LogFile_Open_byIndex(i, ref workpath);

                    Console.WriteLine("\r\n" + Conversions.ToString(i) + " ==> " + workpath);

                    DATALOG.HS_GetLogFile_AIScanConfigInfo(logFile, ref Ch, ref Gain, ref TriggerMode, ref SampleRate, ref DataTransMethod, ref Offset);

                    Console.WriteLine("Ch= " + Conversions.ToString(Ch) + ",Gain= " + Conversions.ToString(Gain) + ",TriggMode= " + Conversions.ToString(TriggerMode) + ",SampleRate= " + Conversions.ToString(SampleRate) + ",DataTransMethod= " + Conversions.ToString(DataTransMethod));

                    // `Offset` was just filled with the file's scan offset and is reset here so it
                    // can act as the per-channel output.
                    dataCnt = 0;
                    Offset = 0;
                    // Ch comes from the file's own configuration. If it is 0 the loop body never
                    // runs.
                    for (j = 0; j <= Ch - 1; j++)
                    {
                        // This uses the `Gain` code read from the file's own configuration, not
                        // the one configured on the device in step 1.
                        DATALOG.HS_GetLogFile_GainOffset(logFile, j, Gain, ref dataCnt, ref Offset);
                        Console.WriteLine(Conversions.ToString(j) + ",Gain= " + Conversions.ToString(dataCnt) + ",Offset= " + Conversions.ToString(Offset));
                    }

                    UInt32 LogFilesize;
                    Int32 Filetype;
                    Int32 FileDataTransMethod;

                    string defaultlogFilename;
                    LogFilesize = 0;
                    Filetype = 0;
                    FileDataTransMethod = 0;
                    defaultlogFilename = "";

                    // Read func Info
                    DATALOG.HS_GetLogFileInfo(logFile, ref defaultlogFilename, ref LogFilesize, ref Filetype, ref FileDataTransMethod);

                    // Name, size, type and transfer method arrive by ref from `HS_GetLogFileInfo`,
                    // but only size and type are printed.
                    Console.WriteLine("Filesize= " + Conversions.ToString(LogFilesize) + ",Filetype= " + Conversions.ToString(Filetype));

                    //****************************************************************
                    // Read data from file
                    //****************************************************************

                    int[] AIdataCount = new int[targetCnt];
                    // This reads `targetCnt` values starting at index 0 into a buffer of exactly
                    // that length. The count comes from step 1's readback, not from the file's
                    // `Samplecount`.
                    DATALOG.HS_GetLogFile_AIDataHex(logFile, 0, targetCnt, AIdataCount);

                    int ii;
                    UInt32 Samplecount;
                    string DataTime;
                    DataTime = "";
                    string starttime;
                    starttime = "";
                    Samplecount = 0;

                    ii = 0;
                    DATALOG.HS_GetLogFile_AIScanSampleInfo(logFile, ref Samplecount, ref DataTime, ref starttime);
                    Console.WriteLine("Samplecount= " + Conversions.ToString(Samplecount) + ",DataTime= " + DataTime + ",StartTime= " + starttime);

                    // This prints indices 0–39 as five rows of eight, so each row holds one value
                    // per channel when eight channels are interleaved.
                    while (ii < 40)
                    {
                        Console.WriteLine(AIdataCount[ii].ToString("00000") + "," + AIdataCount[ii + 1].ToString("00000") + "," + AIdataCount[ii + 2].ToString("00000") + "," + AIdataCount[ii + 3].ToString("00000") + "," + AIdataCount[ii + 4].ToString("00000") + "," + AIdataCount[ii + 5].ToString("00000") + "," + AIdataCount[ii + 6].ToString("00000") + "," + AIdataCount[ii + 7].ToString("00000"));
                        ii = ii + 8;
                    }

                    // Each handle is closed here, before the next index is opened.
                    DATALOG.HS_LogFile_Close(logFile);
                }
            }
            else
            {
                Console.WriteLine("No File!!");
            }

            // --- Step2 File Operation END---
            Console.WriteLine("Press 'Q' to quit program");
            ConsoleKeyInfo QuitInput;
            do
            {
                // Keys other than Q are read and ignored, so only Q ends the program.
                QuitInput = Console.ReadKey(true);
            } while (QuitInput.Key != ConsoleKey.Q);
        }
    }
}
