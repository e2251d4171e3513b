using System;
using System.Linq;

namespace AI_Scan_N_Sample_PreTrigger
{
    using HSDAQNet;
    using PACNET;
    using System.Threading;
    using System.Text.RegularExpressions;

    static class Module1
    {
        /// <summary>
        /// Accepts only dotted IPv4 addresses with each octet from 0 to 255. Empty text, host names
        /// and extra spaces do not match.
        /// </summary>
        public static bool IsIP(String ip)
        {
            return Regex.IsMatch(ip, @"^((2[0-4]\d|25[0-5]|[01]?\d\d?)\.){3}(2[0-4]\d|25[0-5]|[01]?\d\d?)$");
        }

        [STAThread]
        public static void Main()
        {
            ushort[] iGainCode = new ushort[8] ;
            IntPtr hCOM;
            string sCOM;
            short iChannel;
            short iMode;
            ushort iGain;
            short iOffset;

            short[] iOffset_S = new short[8];

            bool bRetValue, bEnd, bCheckIP;
            uint iRetrievedCount;

            string IPaddress = "";
            bCheckIP = false;
            bEnd = false;
            iOffset = 0;
            iGain = 0;

            /////////////////////////////////////AI Scan parameters setting//////////////////////////////////////
            iChannel = 8;  // 8 analog input channels
            iMode = 0;    // Normal Single-ended
            sCOM = "COM13,9600,N,8,1";
            uint ScanCount = 30000; // scan count at a time.
            short TrigType;
            int SampleRate = 30000; // 30000 S/s
            short syncTrigSource;

            TrigType = 3;
            short BATrigSource = 0;
            ushort AI_BufState = 0;

            uint AI_BufCnt = 0;

            // Repeats until the input matches IsIP; the device is never created with text that
            // fails the check.
            while (bCheckIP != true)
            {
                Console.WriteLine("Please Enter IP!!");
                IPaddress = Console.ReadLine();
                bCheckIP = IsIP(IPaddress);

                if (bCheckIP == false)
                {
                    Console.WriteLine("Please enter the correct IP");
                }
                else
                {
                    bCheckIP = true;
                    Thread.Sleep(100);
                }
            }

            syncTrigSource = 0;  // None.

            IntPtr dHandle;
            dHandle = HSDAQNet.Sys.HS_Device_Create(IPaddress);
            Console.WriteLine("ET-7H16 Analog Input Scan Testing [N sample mode & Pre-trigger] using I-7088");
            Console.WriteLine("HSDAQ SDK Ver= " + HSDAQNet.Sys.GetSDKVersion());
            Console.WriteLine("ET7H16 Firmware Ver= " + HSDAQNet.Sys.GetFirmwareVersion(dHandle));
            ////////////////Initial I-7088////////////////////////////
            hCOM = UART.Open(sCOM);
            //Set PWM to start
            PWM.SetPWMStart(hCOM, PAC_IO.PAC_REMOTE_IO(1), 0);
            //////////////AI Scan setting///////////////             
            bRetValue = HSIO.HS_SetAIScanParam(dHandle, iChannel, iMode, TrigType, SampleRate, ScanCount, BATrigSource, syncTrigSource);
            // Reads the parameters back into the same variables, so later prints and the stop
            // condition use what the device holds. This runs even when the set call failed.
            HSIO.HS_GetAIScanParam(dHandle, ref iChannel,ref iMode, ref TrigType, ref SampleRate, ref ScanCount, ref BATrigSource, ref syncTrigSource);

            Console.WriteLine("Ch=" + iChannel + ",Gain=" + iMode + ",TrigMode=" + TrigType + ",sampleRate=" + SampleRate + ",targetCnt=" + ScanCount);

            // Reads the factory gain and offset of each of the 8 channels for the current mode;
            // these are stored but used nowhere below.
            for (int i = 0; i <= 7; i++)
            {
                // HS_ReadGainOffset: Read AI gain and Offset values that have been calibrated by manufacturer, one time only for
                // initial setting in system.
                Config.HS_ReadGainOffset(dHandle, i, iMode, ref iGain, ref iOffset);
                iGainCode[i] = iGain;
                iOffset_S[i] = iOffset;
            }

            if (bRetValue == false)
            {
                Console.WriteLine("Error code1 0x" + HSDAQNet.ErrHandling.GetLastError().ToString("x8"));
                HSDAQNet.Sys.HS_Device_Release(dHandle);
                UART.Close(hCOM);
            }
            else
            {
                /////////////////////////////////////// Start scanning ///////////////////////////////////////

                bRetValue = HSIO.HS_StartAIScan(dHandle);

                // On failure the loop is skipped.
                if (bRetValue == false)
                {
                    Console.WriteLine("Error code2 0x" + HSDAQNet.ErrHandling.GetLastError().ToString("x8"));
                    bEnd = true;
                }

                Console.WriteLine("Press any key to trigger an external signal....");

                while (!bEnd)
                {
                    // check buffer status
                    bRetValue = HSIO.HS_GetAIBufferStatus(dHandle, ref AI_BufState, ref AI_BufCnt); // ansync function.

                    // FAQ : error occured
                    if (bRetValue == false)
                    {
                        Console.WriteLine("Error code3 0x" + HSDAQNet.ErrHandling.GetLastError().ToString("x8"));
                    }
                    else  // Buffer status returned successfully 
                    {
                        /* Scanning stop conditions for MaxSampleRate*/
                        /* Normal mode : Buffer overrun */
                        /* N Sample/Cycled mode : Reached the target count */

                        /* Scanning stop conditions for lowSampleRate//////// */
                        /* Retrigger mode */
                        /* Normal mode : Buffer overrun */
                        /* N Sample/Cycled mode : Reached the target count */

                        // Check AI_BufState.ERROR status first
                        if ((AI_BufState > 2) && ((AI_BufState & 0x8) != 0))
                        {
                            Console.WriteLine("BufferStatus Error<{0}>,{1}", AI_BufState, AI_BufCnt);
                            break;
                        }

                        // N-sample mode ends once the buffered count reaches the ScanCount read
                        // back from the device and the state is above 2; the read-back value is
                        // compared, not the one requested.
                        if ((AI_BufCnt >= ScanCount) && (AI_BufState > 2))
                        {
                            // the data count returned from Buffer is equal to scan_count chose in function HS_SetAIScanParam in 
                            // N sample/cycle mode
                            bEnd = true;
                        }

                    } // else

                    if (Console.KeyAvailable) // key pushed
                    {
                        // The key is read, so that one press fires the trigger once.
                        Console.ReadKey(true);
                        Thread.Sleep(100);
                        // The port handle is only checked here, after a keypress, and the PWM
                        // calls below still run when it is -1.
                        if ((long)hCOM == -1)
                        {
                            uint retStatus = PACNET.ErrHandling.GetLastError();
                            Console.WriteLine(((PACNET.ErrCode)retStatus).ToString() + "I-7088 COM Port open error\r\nError Code: 0x" + retStatus.ToString("X"));
                        }

                        // 10000 is the PWM frequency on channel 0 of remote module 1; the pulse is
                        // the external trigger the pre-trigger scan waits for.
                        bRetValue = PWM.SetPWMFrequency(hCOM, PAC_IO.PAC_REMOTE_IO(1), 0, 10000);
                        if (!bRetValue)
                        {
                            uint retStatus = PACNET.ErrHandling.GetLastError();
                            Console.WriteLine(((PACNET.ErrCode)retStatus).ToString() + "\nError Code: 0x" + retStatus.ToString("X"));
                        }
                        else
                        {
                            PWM.SetPWMMode(hCOM, PAC_IO.PAC_REMOTE_IO(1), 0, 1);
                            PWM.SetPWMStart(hCOM, PAC_IO.PAC_REMOTE_IO(1), 1);
                            Console.WriteLine("The signal is triggered");
                        }
                        // The output stays on for about one second and is then turned off again.
                        // During that time the buffer is not polled.
                        Thread.Sleep(1000);
                        PWM.SetPWMStart(hCOM, PAC_IO.PAC_REMOTE_IO(1), 0);
                    }

                    // Sets the polling interval to about 10 ms between buffer status checks.
                    Thread.Sleep(10);
                } // while !bEnd

                /////////////////////////////////////// Stop scanning ///////////////////////////////////////

                float[] AI_Buffer = new float[AI_BufCnt * 8 * 2];
                iRetrievedCount = 0;

                // read AI buffer and return value in AI_Buffer(float data).
                iRetrievedCount = HSIO.HS_GetAIBuffer(dHandle, AI_Buffer, AI_BufCnt);

                // stop scanning anyway
                HSIO.HS_StopAIScan(dHandle);

                // close device manually
                HSDAQNet.Sys.HS_Device_Release(dHandle);

                //uart close
                UART.Close(hCOM);

                Console.WriteLine(); Console.WriteLine("AP total read = " + iRetrievedCount); Console.WriteLine();

                Console.WriteLine("Press 'Q' to quit program");
                ConsoleKeyInfo keydata;
                // The final wait ignores every key except Q.
                do
                {
                    keydata = Console.ReadKey(true);
                }
                while (keydata.Key != ConsoleKey.Q);
            }

        } // End of sub
    } // End of module
}
