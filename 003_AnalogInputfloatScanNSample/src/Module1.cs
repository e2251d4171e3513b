/*
 * Reads an IP address from the console, opens an HSDAQNet device at it, applies and reads back
 * analog-input scan settings, then prints the stored gain and offset of channels 0 to 7. If the
 * settings were accepted, it starts a scan and polls the buffer status until enough data is
 * counted or an error bit shows. It then copies the data into a float array, stops the scan and
 * releases the device. Every path ends by waiting for the Q key.
 */
using HSDAQNet;
using System;
using System.Text.RegularExpressions;
using System.Threading;

using Microsoft.VisualBasic.CompilerServices;

namespace Analog_Input_float_Scan_N_Sample {
    internal static class Module1 {
        public static bool IsIP(string ip) {
            return Regex.IsMatch(ip, @"^((2[0-4]\d|25[0-5]|[01]?\d\d?)\.){3}(2[0-4]\d|25[0-5]|[01]?\d\d?)$");
        }

        [STAThread]
        public static void Main() {
            IntPtr hDevice;
            string strIp = "";
            bool validIp = false;
            bool result = false;
            bool ipEntered = false;
            bool scanDone = false;
            ushort gain = 0;
            short offset = 0;
            ushort[] gains = new ushort[8];
            short[] offsets = new short[8];
            short analogInputChannel = 8;
            short analogInputGain = 0;
            short analogInputTriggerMode = 0;
            int analogInputSampleRate = 35000;
            uint analogInputTargetCount = 10000;
            short analogInputIsExtClock = 0;
            short analogInputEnableExtStart = 0;
            ushort bufferStatus = 0;
            uint dataCount = 0;
            uint nread;
            // Keeps prompting until IsIP accepts the input; only then is strIp used to create the
            // device.
            while (!ipEntered) {
                Console.WriteLine("Please Enter IP!!");
                strIp = Console.ReadLine();
                validIp = IsIP(strIp);
                if (!validIp) {
                    Console.WriteLine("Please enter the correct IP");
                    continue;
                }
                ipEntered = true;
                Thread.Sleep(100);
            }

            hDevice = Sys.HS_Device_Create(strIp);
            Console.WriteLine("HSDAQ SDK Ver= " + Sys.GetSDKVersion().ToString());
            Console.WriteLine("ET7H16 Firmware Ver= " + Sys.GetFirmwareVersion(hDevice).ToString());
            result = HSIO.HS_SetAIScanParam(hDevice, analogInputChannel, analogInputGain, analogInputTriggerMode, analogInputSampleRate, analogInputTargetCount, analogInputIsExtClock, analogInputEnableExtStart);
            // Reads the settings back into the same variables, so the printed line and the later
            // target-count comparison use what the device reports rather than the values assigned
            // above.
            HSIO.HS_GetAIScanParam(hDevice, ref analogInputChannel, ref analogInputGain, ref analogInputTriggerMode, ref analogInputSampleRate, ref analogInputTargetCount, ref analogInputIsExtClock, ref analogInputEnableExtStart);
            Console.WriteLine("Ch=" + Conversions.ToString(analogInputChannel) + ",Gain=" + Conversions.ToString(analogInputGain) + ",TrigMode=" + Conversions.ToString(analogInputTriggerMode) + ",sampleRate=" + Conversions.ToString(analogInputSampleRate) + ",targetCnt=" + Conversions.ToString(analogInputTargetCount));
            int i = 0;
            do {
                // Reads gain and offset for each channel 0 to 7 under the read-back gain setting;
                // this runs whether or not the scan settings were accepted.
                Config.HS_ReadGainOffset(hDevice, i, analogInputGain, ref gain, ref offset);
                gains[i] = gain;
                offsets[i] = offset;
                Console.WriteLine("[ch" + Conversions.ToString(i) + "]Gain = " + Conversions.ToString(gain) + " , Offset = " + Conversions.ToString(offset));
                i++;
            }
            while (i <= 7);
            // If the settings were rejected, the error code is printed as eight hex digits and the
            // device is released without starting a scan.
            if (!result) {
                Console.WriteLine("Error code1 0x" + ErrHandling.GetLastError().ToString("x8"));
                Sys.HS_Device_Release(hDevice);
            }
            else {
                result = HSIO.HS_StartAIScan(hDevice);
                // A failed start is reported and polling is skipped.
                if (!result) {
                    Console.WriteLine("Error code2 0x" + ErrHandling.GetLastError().ToString("x8"));
                    scanDone = true;
                }

                while (!scanDone) {
                    result = HSIO.HS_GetAIBufferStatus(hDevice, ref bufferStatus, ref dataCount);
                    if (!result) {
                        Console.WriteLine("Error code3 0x" + ErrHandling.GetLastError().ToString("x8"));
                        continue;
                    }
                    // A status above 2 with bit value 8 set ends polling early; the code after the
                    // loop still allocates and reads using whatever dataCount holds.
                    if (bufferStatus > 2 && ((bufferStatus & 8) != 0)) {
                        Console.WriteLine("BufferStatus Error<" + Conversions.ToString(bufferStatus) + ">," + Conversions.ToString(dataCount));
                        break;
                    }
                    // Stop waiting only once the data count reaches the target and the status is
                    // past 2; either alone keeps polling.
                    if (dataCount >= analogInputTargetCount && bufferStatus > 2) {
                        scanDone = true;
                    }
                }

                // Room for 16 floats per counted value: a count of 10000 gives 160000 elements, and
                // the checked cast throws if that passes int range.
                float[] buffer = new float[checked((int)(dataCount * 16L))];
                nread = HSIO.HS_GetAIBuffer(hDevice, buffer, dataCount);
                // Stops the scan before releasing the handle; hDevice is not used after release.
                HSIO.HS_StopAIScan(hDevice);
                Sys.HS_Device_Release(hDevice);
                Console.WriteLine("\r\nAP total read = " + Conversions.ToString(nread) + "\r\n");
            }

            Console.WriteLine("Press 'Q' to quit program");
            ConsoleKeyInfo consoleKeyInfo;
            // Waits for Q; intercept hides the keystroke, and any other key is ignored.
            do {
                consoleKeyInfo = Console.ReadKey(intercept: true);
            }
            while (consoleKeyInfo.Key != ConsoleKey.Q);
        }
    }
}
