/*
 * Reads an IP address from the console, opens an acquisition device at that address and a serial
 * port for pulse output, sets up an 8-channel analog input scan, and polls the scan buffer until
 * the device-reported target count is reached. While it polls, each key press drives a pulse burst
 * on a remote module. The captured points are then copied into a float array, the scan is stopped,
 * and both handles are released. The scan settings must be set before the scan starts, and the
 * buffer must be read before the scan stops and the device is released.
 */
using System;
using System.Linq;
using Microsoft.VisualBasic;

using System.IO;
using HSDAQNet;
using PACNET;
using System.Threading;

namespace Analog_Input_float_Ext_CLK
{
    static class Module1
    {

        public static bool IsIP(string ip)
        {

            return (System.Text.RegularExpressions.Regex.IsMatch(ip, @"^((2[0-4]\d|25[0-5]|[01]?\d\d?)\.){3}(2[0-4]\d|25[0-5]|[01]?\d\d?)$"));
        }

        [STAThread]
        static void Main()
        {

            bool blRet;
            ushort wNowBufferStatus = 0;
            ushort wNowGain = 0;
            uint dwNowScanIdx = 0u;
            uint dwReadCount;//output from getAIBuffer
            short nNowOffset = 0;
            short nCfgChCount;
            // Scan count that ends the polling loop; the device may replace it at the read-back
            // call.
            uint dwTargetCnt = 20000;
            short nGainCode;


            // Number of pulses sent for each key press.
            short nPwmPulseCount = 20000;//trigger pwm for PulseCount value------>AI trigger

            int nSampleRate = 30000;


            bool bexit;
            string strIP = "";
            bool blFlagIP = false;

            bexit = false;
            // Keeps asking with no retry limit until the input passes the IP check.
            while (bexit == false)
            {   //******for AI testing assign IP *******
                Console.WriteLine("Please Enter IP!!");
                strIP = Console.ReadLine();

                blFlagIP = IsIP(strIP);
                if (blFlagIP == false)
                {
                    Console.WriteLine("Please enter the correct IP");

                }
                else
                {
                    bexit = true;
                    Thread.Sleep(100);
                }
            }

            //*************************************************************
            IntPtr hDevice = HSDAQNet.Sys.HS_Device_Create(strIP);
            IntPtr hCommHandle;
            string strConfig = "COM13,9600,N,8,1";
            // Port, baud rate, parity, data bits and stop bits in the usual serial configuration
            // form.
            hCommHandle = PACNET.UART.Open(strConfig);    //for trigger test

            //***********************

            Console.WriteLine("HSDAQ SDK Ver= " + HSDAQNet.Sys.GetSDKVersion());
            Console.WriteLine("ET7H16 Firmware Ver= " + HSDAQNet.Sys.GetFirmwareVersion(hDevice));


            //1-----------------------enable AI-----------------------
            nCfgChCount = 8;
            nGainCode = 0;
            short nTrgMode = 1;

            ushort[] aGain = new ushort[8];
            short[] aOffset = new short[8];

            short nTrigOutEn = 0;
            short nTrigOutLevel = 0;

            Directory.CreateDirectory(@"C:\test");
            // OpenOrCreate makes the file if it is absent without truncating an existing one, and
            // it is closed at once.
            FileStream objstream = new FileStream(@"C:\test\test.txt", FileMode.OpenOrCreate);
            objstream.Close();


            blRet = HSIO.HS_SetAIScanParam(hDevice, nCfgChCount, nGainCode, nTrgMode, nSampleRate, dwTargetCnt, nTrigOutEn, nTrigOutLevel);
            // The device's actual settings overwrite the locals by reference, so the target count
            // checked while polling is the reported one.
            HSIO.HS_GetAIScanParam(hDevice, ref nCfgChCount, ref nGainCode, ref nTrgMode, ref nSampleRate, ref dwTargetCnt, ref nTrigOutEn, ref nTrigOutLevel);
            Console.WriteLine("Ch=" + nCfgChCount + ",Gain=" + nGainCode + ",TrigMode=" + nTrgMode + ",sampleRate=" + nSampleRate + ",targetCnt=" + dwTargetCnt);

            //2-----------------------read Offset/Gain calibration from Module-----------------------
            // Offset and gain are read for each of the 8 channels using the gain code the device
            // reported. The values are stored but are not used later in this method.
            for (int i = 0; i <= 7; i++)
            {
                HSDAQNet.Config.HS_ReadGainOffset(hDevice, i, nGainCode, ref wNowGain, ref nNowOffset);
                aGain[i] = wNowGain;
                aOffset[i] = nNowOffset;
            }

            //3-----------------------Start AIScan-----------------------
            if (blRet == false)
            {
                // When configuration fails, both handles are released and Main returns without
                // waiting for Q.
                Console.WriteLine("Error code1 0x" + HSDAQNet.ErrHandling.GetLastError().ToString("x8"));
                HSDAQNet.Sys.HS_Device_Release(hDevice);
                PACNET.UART.Close(hCommHandle);
            }
            else
            {
                blRet = HSIO.HS_StartAIScan(hDevice);//Start for External clock.

                //4----------------------------------Polling wait until scan complete(Polling)
                if (blRet == false)
                {
                    Console.WriteLine("Error code2 0x" + HSDAQNet.ErrHandling.GetLastError().ToString("x8"));
                }
                Console.WriteLine("Press any key to trigger an external signal....");
                // A failed start skips the polling.
                bool bScanDone = !blRet;
                while (bScanDone == false)
                {
                    blRet = HSIO.HS_GetAIBufferStatus(hDevice, ref wNowBufferStatus, ref dwNowScanIdx);
                    // A failed status read is only logged, and polling continues.
                    if (blRet == false)
                    {
                        Console.WriteLine("Error code3 0x" + HSDAQNet.ErrHandling.GetLastError().ToString("x8"));
                    }
                    else
                    {
                        // Status values above 2 with the 8 bit set end polling as an error: 10
                        // breaks out, while 3 does not.
                        if (wNowBufferStatus > 2 && (wNowBufferStatus & 8) != 0)
                        {
                            Console.WriteLine("BufferStatus Error<" + wNowBufferStatus + ">," + dwNowScanIdx);
                            break;
                        }
                        // For example, with a target of 20000, index 20000 and status 3 end the
                        // loop; index 19999 keeps polling.
                        if (dwNowScanIdx >= dwTargetCnt & wNowBufferStatus > 2)
                        {
                            bScanDone = true;
                        }
                    }
                    // A pressed key is read, so that each press fires one pulse burst.
                    if (Console.KeyAvailable)
                    {
                        Console.ReadKey(true);
                        Thread.Sleep(100);
                        uint dwError;
                        if (hCommHandle == (IntPtr)(-1))
                        {
                            dwError = PACNET.ErrHandling.GetLastError();
                            Console.WriteLine(((PACNET.ErrCode)dwError) + "I-7088 COM Port open error\r\n" + "Error Code: 0x" + dwError.ToString("X"));
                        }

                        // If this call fails, the pulse count and start are skipped, but the stop
                        // below is still sent.
                        blRet = PWM.SetPWMFrequency(hCommHandle, PAC_IO.PAC_REMOTE_IO(0x1), 0, 10000);
                        if (!blRet)
                        {
                            dwError = PACNET.ErrHandling.GetLastError();
                            Console.WriteLine(((PACNET.ErrCode)dwError) + "\nError Code: 0x" + dwError.ToString("X"));
                        }
                        else
                        {
                            PWM.SetPWMPulseCount(hCommHandle, PAC_IO.PAC_REMOTE_IO(0x1), 0, nPwmPulseCount);
                            PWM.SetPWMStart(hCommHandle, PAC_IO.PAC_REMOTE_IO(0x1), 1);
                            Console.WriteLine("The external CLK signal is triggered");
                        }
                        // The output runs for about one second before it is stopped, so each press
                        // produces one bounded burst.
                        Thread.Sleep(1000);
                        PACNET.PWM.SetPWMStart(hCommHandle, PAC_IO.PAC_REMOTE_IO(1), 0);

                    }
                    // Sets the polling interval between status reads.
                    Thread.Sleep(200);
                }
                //5-----------------------Read back all points from FIFO buffer-----------------------
                var obBuffer = new float[dwNowScanIdx * 8 * 2];
                // The returned count is the one printed later as the total read.
                dwReadCount = HSIO.HS_GetAIBuffer(hDevice, obBuffer, dwNowScanIdx);

                //6-----------------------We want AD converter back to original status-----------------------


                HSIO.HS_StopAIScan(hDevice);
                HSDAQNet.Sys.HS_Device_Release(hDevice);
                PACNET.UART.Close(hCommHandle);


                Console.WriteLine("\r\nAP total read = " + dwReadCount + "\r\n");
                Console.WriteLine("Press 'Q' to quit program");
                ConsoleKeyInfo KbReadKey;
                do
                {
                    KbReadKey = Console.ReadKey(true);
                } while (KbReadKey.Key != ConsoleKey.Q);
            }


        }
    }
}
