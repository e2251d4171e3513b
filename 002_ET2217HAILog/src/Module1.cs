/*
 * Runs a console session against one ET-2217H data acquisition device. It asks for an IPv4 address
 * until IsIP accepts it, opens the device, enables and types eight channels, and logs samples into
 * the working directory. Capture polls the sample count until it reaches a limit, a buffer status
 * bit is raised or Q is pressed. The logger is then stopped and the device released. Every log
 * file found in that directory is reopened and the first forty values of each are printed, and the
 * program waits for Q before exiting.
 */
using System;
using System.Threading;
using System.Text.RegularExpressions;
using System.IO;

using HSDAQNet;

namespace ET_2217H_AI_Log
{
    static class Module1
    {
        public static bool IsIP(string ip)
        {
            return Regex.IsMatch(ip, @"^((2[0-4]\d|25[0-5]|[01]?\d\d?)\.){3}(2[0-4]\d|25[0-5]|[01]?\d\d?)$");
        }

        [STAThread]
        public static void Main()
        {
            IntPtr ptrDAQ;

            string ip = "";

            bool ok, ipEntered, stopCapture;
            bool validip = false;

            uint total = 0;
            uint BufferStatus = 0;

            stopCapture = false;
            ipEntered = false;
            ok = false;

            int ch_enable = 1;
            int ch_type = 4;
            int channelCount = 8;
            int samplingRate = 1000;
            int mode = 1;

            // Log files are written to, and later read back from, the process's working directory.
            string path;
            path = System.IO.Directory.GetCurrentDirectory();

            Console.WriteLine("This example program is only applicable to the ET-2217H !!");

            while (!ipEntered)
            {
                Console.WriteLine("Please Enter IP!!");
                ip = Console.ReadLine();

                validip = IsIP(ip);

                if (!validip)
                {
                    Console.WriteLine("Please enter the correct IP");
                }
                else
                {
                    ipEntered = true;
                    Thread.Sleep(100);
                }
            }


            // A zero handle skips all remaining work, so the program ends without printing any
            // message.
            ptrDAQ = HSDAQNet.Sys.HS_Device_Create(ip);
            
            if (ptrDAQ != IntPtr.Zero)
            {
                for (int i = 0; i <= channelCount - 1; i++)
                {
                    // channel enable
                    HSDAQNet.Config.HS_SetConfig(ptrDAQ, 7, i, ch_enable);
                    System.Threading.Thread.Sleep(100);
                    // Reading back into ch_enable and ch_type means the value the device reports
                    // for one channel is the value written to the next channel.
                    HSDAQNet.Config.HS_GetConfig(ptrDAQ, 7, i, ref ch_enable);
                    System.Threading.Thread.Sleep(100);

                    // AD type
                    HSDAQNet.Config.HS_SetConfig(ptrDAQ, 8, i, ch_type);
                    System.Threading.Thread.Sleep(100);
                    HSDAQNet.Config.HS_GetConfig(ptrDAQ, 8, i, ref ch_type);

                    Console.WriteLine("[ch{0}] Enable = {1} , Type = {2}", i, ch_enable, ch_type);
                }

                // ok is set to true here, so the error branch below never runs.
                ok = true;

                if (!ok)
                {
                    Console.WriteLine("Error code1 0x" + HSDAQNet.ErrHandling.GetLastError().ToString("x8"));
                }
                else
                {
                    Console.WriteLine(DateTime.Now);

                    ok = HSDAQNet.DATALOG.HS_StartLogger(ptrDAQ, path, 1, mode);
                    if (!ok)
                    {
                        Console.WriteLine("Error code2 0x" + HSDAQNet.ErrHandling.GetLastError().ToString("x8"));
                        // If the logger fails to start, the capture loop is skipped, but the
                        // logger stop and device release below still run.
                        stopCapture = true;
                    }

                    Console.WriteLine("Press 'Q' to stop capturing data");

                    while (!stopCapture)
                    {
                        ok = HSIO.HS_GetTotalSamplingStatus(ptrDAQ, ref total, ref BufferStatus);
                        // The carriage return keeps redrawing the running count on the same
                        // console line.
                        Console.Write(total + "\r");

                        if (!ok)
                        {
                            Console.WriteLine("Error code3 0x" + HSDAQNet.ErrHandling.GetLastError().ToString("x8"));

                        }
                        else
                        {
                            // Any of bits 2, 4 or 8 ends capture through break, which bypasses the
                            // remaining checks; bit 1 and higher bits are not tested here.
                            if ((BufferStatus & 2u) == 2u || (BufferStatus & 4u) == 4u || (BufferStatus & 8u) == 8u)
                            {
                                Console.WriteLine("BufferStatus Error<" + BufferStatus.ToString() + ">," + total.ToString());
                                break;
                            }
                        }

                        // With samplingRate at 1000 the loop ends once the reported total reaches
                        // 8000.
                        if (total >= samplingRate * 8)
                        {
                            stopCapture = true;
                        }

                        // KeyAvailable does not block, so polling continues between key presses.
                        if (Console.KeyAvailable)
                        {
                            ConsoleKeyInfo key;
                            key = Console.ReadKey(true);
                            if (key.Key == ConsoleKey.Q)
                            {
                                stopCapture = true;
                            }
                        }
                    }

                    HSDAQNet.DATALOG.HS_StopLogger(ptrDAQ);
                    Thread.Sleep(10);

                    // The device is released before the files are read; the file calls below use
                    // only the directory path and per-file handles.
                    HSDAQNet.Sys.HS_Device_Release(ptrDAQ);

                    Console.WriteLine("\r\nAP total read = " + total.ToString() + "\r\n");
                }

                int fileNum = 0;
                IntPtr logHandle;
                string startTime = "";
                string dataTime = "";
                uint sampleCount = 0;
                string startLogFile = "";

                Thread.Sleep(10);
                // The returned count drives index-based opening from 0 upward; a count of zero or
                // less skips the loop entirely.
                fileNum = DATALOG.HS_GetAllLogFiles(path, mode);
                Console.WriteLine("fileNum : {0}", fileNum);

                int j;
                for (j = 0; j <= fileNum - 1; j++)
                {
                    logHandle = DATALOG.HS_LogFile_Open_byIndex(j, ref startLogFile);

                    DATALOG.HS_GetLogFile_AIScanSampleInfo(logHandle, ref sampleCount, ref dataTime, ref startTime);

                    Console.WriteLine("Open file : " + startLogFile);
                    // The array holds exactly sampleCount floats; with sampleCount 0 it is empty and
                    // indexing it below throws.
                    float[] data = new float[sampleCount];
                    Console.WriteLine(sampleCount);
                    // Fills data with sampleCount values starting at offset 0 of the opened file.
                    HSDAQNet.DATALOG.HS_GetLogFile_AIData(logHandle, 0, sampleCount, data);

                    int i;
                    // Prints the first 40 values, five rows of eight comma-separated readings;
                    // this needs sampleCount of at least 40.
                    for (i = 0; i <= 39; i++)
                    {
                        // Every eighth value, at indexes 7, 15, 23, 31 and 39, ends a row with
                        // CRLF; the others are followed by a comma.
                        if (i % channelCount == channelCount - 1)
                        {
                            Console.Write(data[i].ToString("F4") + "\r\n");
                        }
                        else
                        {
                            Console.Write(data[i].ToString("F4") + ",");
                        }
                    }

                    // Each file handle is closed before the next index is opened.
                    DATALOG.HS_LogFile_Close(logHandle);
                }

                Console.WriteLine("Press 'Q' to quit program");

                ConsoleKeyInfo key1;
                do
                {
                    // Keys are read without echo, and any key other than Q is discarded.
                    key1 = Console.ReadKey(true);
                }
                while (key1.Key != ConsoleKey.Q);
            }
        }
    }
}
