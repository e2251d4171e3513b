/*
 * Reads a fixed number of analog input samples from a networked acquisition device in a console
 * session. Main asks for an IPv4 address until IsIP accepts it, then creates a device handle and
 * prints version details. It sets the scan parameters and reads them back, starts the scan, and
 * polls the buffer status until the buffered count reaches the target, which it reads in one call.
 * Once the handle exists it is released on every path, and the program then waits for Q.
 */
using System;
using System.Text.RegularExpressions;
using System.Threading;
using HSDAQNet;
using static HSDAQNet.Sys;
using static HSDAQNet.HSIO;


namespace PETAR400_AI_Buffre_N_Sample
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
            // AIScan設定參數
            const short AI_CH_CNT = 4;//通道數
                               //若ChBuf_Enable參數不等於0，可設為0
            short Ch;
            short GainCode;//0~10;請先參考[產品Datasheet#8 Analog Input]，內函以輸入的輸入範圍為主；ex:G0=±10V
            short TRIG_MODE;//0=TRIG_SOFT,請考慮到尚未開始AIScan所以須設AI_TRIG_SOFT;1=TRIG_POS_EDGE
            int SAMPLE_RATE;//取樣率 (S/s)
            uint TARGET_CNT;//讀取資料筆數 ex:SAMPLE_RATE 1000 -> 1s finish
            short ChBuf_Enable;//0=Use share buffer
            short ABort;
            bool ipEntered;
            bool scanDone;
            ushort BufferStatus = 0;
            uint readsize = 0;
            bool ret = false;
            scanDone = false;
            ipEntered = false;
            Ch = AI_CH_CNT;
            uint totalsize = 0;
            GainCode = 0;
            uint bufSample = 0;
            TRIG_MODE = 0;
            TARGET_CNT = 10000;// 儲存1秒的資料量
            SAMPLE_RATE = 32000; // 某個固定值
            ChBuf_Enable = 0;
            ABort = 0;
            string IP = "";
            while (!ipEntered)
            {
                Console.WriteLine("Please Enter IP!!");
                IP = Console.ReadLine();
                ret = IsIP(IP);
                if (!ret)
                {
                    Console.WriteLine("Please enter the correct IP");
                }
                else
                {
                    ipEntered = true;
                    Thread.Sleep(100);
                }
            }
            IntPtr hsDevice;
            //Step 1:創建Device物件
            hsDevice = HS_Device_Create(IP);
            Console.WriteLine("Module Name= " + HS_GetModelName(hsDevice));
            Console.WriteLine("HSDAQ Ver= " + HSDAQNet.Sys.GetSDKVersion());
            Console.WriteLine("HSDAQNet Ver= " + HSDAQNet.Sys.GetHSDAQNetVersion());
            Console.WriteLine("Firmware Ver= " + GetFirmwareVersion(hsDevice));
            // The scan is started only if these parameters were accepted. On failure the device is
            // released without starting.
            ret = HS_SetAIScanParam(hsDevice, Ch, GainCode, TRIG_MODE, SAMPLE_RATE, TARGET_CNT, ChBuf_Enable, ABort);
            // The read-back overwrites the locals, including TARGET_CNT. Whatever count the device
            // reports is the value the polling loop later compares and reads.
            HS_GetAIScanParam(hsDevice, ref Ch, ref GainCode, ref TRIG_MODE, ref SAMPLE_RATE, ref TARGET_CNT, ref ChBuf_Enable, ref ABort);
            Console.WriteLine("Ch=" + Ch + ",Gain=" + GainCode + ",TrigMode=" + TRIG_MODE + ",sampleRate=" + SAMPLE_RATE + ",targetCnt=" + TARGET_CNT);
            if (!ret)//Setting parameters fail
            {
                long error = ErrHandling.GetLastError();
                Console.WriteLine("Error code1 0x" + error.ToString("x8"));
                HS_Device_Release(hsDevice);
            }
            else
            {
                ret = HS_StartAIScan(hsDevice);
                if (!ret)
                {
                    long error = ErrHandling.GetLastError();
                    Console.WriteLine("Error code2 0x" + error.ToString("x8"));
                    // Setting scanDone skips the polling loop, so a failed start still reaches the
                    // stop and release below.
                    scanDone = true;
                }
                while (!scanDone)
                {
                    ret = HS_GetAIBufferStatus(hsDevice, ref BufferStatus, ref bufSample);
                    // The array holds one slot more than the reported count. The checked addition
                    // throws instead of wrapping when bufSample is uint.MaxValue.
                    var aiData = new float[checked(bufSample + 1)];//儲存點數為bufsample = AISampleRate*timeout
                                                 //public int InBufCount;!! 單位是Byte=>(ex:八個Channel borad，
                                                 //	The Sample Count of data which is wrriten into Buffer
                                                 //	Ch_Count * AISampleRate * signalTime)
                    if (!ret)//Get AI buffer status fail
                    {
                        // A failed status query is only printed; the loop polls again without
                        // leaving.
                        long error = ErrHandling.GetLastError();
                        Console.WriteLine("Error code3 0x" + error.ToString("x8"));
                    }
                    else
                    {
                        // Either status mask, 2 or 8, ends polling at once with scanDone still
                        // false, so nothing is read.
                        if (((BufferStatus & 2) == 2) || ((BufferStatus & 8) == 8))
                        {
                            Console.WriteLine("BufferStatus Error<" + BufferStatus + ">," + bufSample);
                            break;
                        }
                        else
                        {
                            // The buffer is read only when its count equals the target exactly.
                            // For any other count, for example 5000 of 10000, the loop simply
                            // polls again.
                            if (bufSample == TARGET_CNT)
                            {
                                readsize = HS_GetAIBuffer(hsDevice, aiData, TARGET_CNT);
                                totalsize = checked(totalsize + readsize);
                                // A single read must return the whole target. A shorter read is
                                // reported as an error and ends polling.
                                if (totalsize == TARGET_CNT)
                                {
                                    scanDone = true;
                                    break;
                                }
                                else
                                {
                                    Console.WriteLine("readsize = " + readsize + "\r\nGet AI buffer error");
                                    break;
                                }
                            }
                        }
                    }
                }
                // The scan is stopped and the device released however the loop ended.
                HS_StopAIScan(hsDevice);
                HS_Device_Release(hsDevice);

                // 顯示結果
                Console.WriteLine("\r\nAP total read = " + totalsize + "\r\n");
            }
            Console.WriteLine("Press 'Q' to quit program");
            // ReadKey(true) does not echo keys, and any key other than Q keeps the window open.
            do
            {
            }
            while (Console.ReadKey(true).Key != ConsoleKey.Q);

        }
    }
}
