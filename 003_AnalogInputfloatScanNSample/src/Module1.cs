using HSDAQNet;
using System;
using System.Text.RegularExpressions;
using System.Threading;

using Microsoft.VisualBasic.CompilerServices;

namespace Analog_Input_float_Scan_N_Sample {
    internal static class Module1 {
        public static bool IsIP(string ip) {
            // Accepts only dotted IPv4 with each octet 0 to 255; leading zeros such as 010 also
            // pass.
            return Regex.IsMatch(ip, @"^((2[0-4]\d|25[0-5]|[01]?\d\d?)\.){3}(2[0-4]\d|25[0-5]|[01]?\d\d?)$");
        }

        [STAThread]
        public static void Main() {
            IntPtr @ref;
            string strIp = "";
            bool flag = false;
            bool flag2 = false;
            bool flag3 = false;
            bool flag4 = false;
            ushort gain = 0;
            short offset = 0;
            ushort[] array = new ushort[8];
            short[] array2 = new short[8];
            short analogInputChannel = 8;
            short analogInputGain = 0;
            short analogInputTriggerMode = 0;
            int analogInputSampleRate = 35000;
            uint analogInputTargetCount = 10000;
            short analogInputIsExtClock = 0;
            short analogInputEnableExtStart = 0;
            ushort bufferStatus = 0;
            uint systemTickCount = 0;
            uint nread;
            while (!flag3) {
                Console.WriteLine("Please Enter IP!!");
                strIp = Console.ReadLine();
                flag = IsIP(strIp);
                if (!flag) {
                    Console.WriteLine("Please enter the correct IP");
                    continue;
                }
                flag3 = true;
                Thread.Sleep(100);
            }

            @ref = Sys.HS_Device_Create(strIp);
            Console.WriteLine("HSDAQ SDK Ver= " + Sys.GetSDKVersion().ToString());
            Console.WriteLine("ET7H16 Firmware Ver= " + Sys.GetFirmwareVersion(@ref).ToString());
            flag2 = HSIO.HS_SetAIScanParam(@ref, analogInputChannel, analogInputGain, analogInputTriggerMode, analogInputSampleRate, analogInputTargetCount, analogInputIsExtClock, analogInputEnableExtStart);
            // Read the settings back so the printout shows what the device accepted, not what was
            // requested.
            HSIO.HS_GetAIScanParam(@ref, ref analogInputChannel, ref analogInputGain, ref analogInputTriggerMode, ref analogInputSampleRate, ref analogInputTargetCount, ref analogInputIsExtClock, ref analogInputEnableExtStart);
            Console.WriteLine("Ch=" + Conversions.ToString(analogInputChannel) + ",Gain=" + Conversions.ToString(analogInputGain) + ",TrigMode=" + Conversions.ToString(analogInputTriggerMode) + ",sampleRate=" + Conversions.ToString(analogInputSampleRate) + ",targetCnt=" + Conversions.ToString(analogInputTargetCount));
            int i = 0;
            do {
                // Calibration is read at the gain just read back, for channels 0 to 7, matching
                // the eight-slot arrays.
                Config.HS_ReadGainOffset(@ref, i, analogInputGain, ref gain, ref offset);
                array[i] = gain;
                array2[i] = offset;
                Console.WriteLine("[ch" + Conversions.ToString(i) + "]Gain = " + Conversions.ToString(gain) + " , Offset = " + Conversions.ToString(offset));
                i = checked(i + 1);
            }
            while (i <= 7);
            if (!flag2) {
                Console.WriteLine("Error code1 0x" + ErrHandling.GetLastError().ToString("x8"));
                Sys.HS_Device_Release(@ref);
            }
            else {
                flag2 = HSIO.HS_StartAIScan(@ref);
                // A failed start is reported and polling is skipped.
                if (!flag2) {
                    Console.WriteLine("Error code2 0x" + ErrHandling.GetLastError().ToString("x8"));
                    flag4 = true;
                }

                while (!flag4) {
                    flag2 = HSIO.HS_GetAIBufferStatus(@ref, ref bufferStatus, ref systemTickCount);
                    // A failed status query retries at once with no delay or limit, so a lost
                    // device keeps this loop printing forever.
                    if (!flag2) {
                        Console.WriteLine("Error code3 0x" + ErrHandling.GetLastError().ToString("x8"));
                        continue;
                    }
                    // Status above 2 with bit 8 set is treated as a buffer fault, so the wait ends
                    // without reading any samples.
                    if (bufferStatus > 2 && ((bufferStatus & 8) != 0)) {
                        Console.WriteLine("BufferStatus Error<" + Conversions.ToString(bufferStatus) + ">," + Conversions.ToString(systemTickCount));
                        break;
                    }
                    // Stop waiting only once the tick count reaches the target and the status is
                    // past 2; either alone keeps polling.
                    if (systemTickCount >= analogInputTargetCount && bufferStatus > 2) {
                        flag4 = true;
                    }
                }

                // Room for 16 floats per tick: a tick count of 10000 gives 160000 elements, and
                // the checked cast throws if that passes int range.
                float[] array3 = new float[checked((int)(unchecked((long)(ulong)systemTickCount * 16L - 1L) + 1))];
                nread = HSIO.HS_GetAIBuffer(@ref, array3, systemTickCount);
                HSIO.HS_StopAIScan(@ref);
                Sys.HS_Device_Release(@ref);
                Console.WriteLine("\r\nAP total read = " + Conversions.ToString(nread) + "\r\n");
            }

            Console.WriteLine("Press 'Q' to quit program");
            ConsoleKeyInfo consoleKeyInfo;
            do {
                consoleKeyInfo = Console.ReadKey(intercept: true);
            }
            while (consoleKeyInfo.Key != ConsoleKey.Q);
        }
    }
}
