using System;

using System.Text.RegularExpressions;
using System.Threading;
using HSDAQNet;

namespace PETAR400_Analog_Threshold_Trigger { 
    internal static class Module1 { 
        public static bool IsIP(string ip) {
            // Accepts exactly four dot-separated numbers from 0 to 255, for example 192.168.0.10.
            // Leading zeros such as 010 still match, while surrounding spaces fail.
            return Regex.IsMatch(ip, @"^((2[0-4]\d|25[0-5]|[01]?\d\d?)\.){3}(2[0-4]\d|25[0-5]|[01]?\d\d?)$");  // 以Regex 物件的 IsMatch 方法，傳回是否成功的配對結果。
        }

        [STAThread]
        public static void Main() {
            ushort BufferStatus = 0;
            string DeviceIP = "";
            bool gTerminate = false;
            bool isIP_yes = false;
            uint ReadCount;
            uint NumberOfScans = 0;

            // Keeps asking until the input matches the IPv4 pattern. No other exit is offered.
            while (!gTerminate)
            {
                Console.WriteLine("Please Enter IP!!");
                DeviceIP = Console.ReadLine();
                isIP_yes = IsIP(DeviceIP);
                if (!isIP_yes)
                {
                    Console.WriteLine("Please enter the correct IP");
                }
                else {
                    gTerminate = true;
                    System.Threading.Thread.Sleep(100);     //延遲 100 毫秒
                }
                                                            //要跳出while迴圈，可以改變內部的los值或使用「break;」敘述，以跳出迴圈，但不能使用「continue;」敘述
            }

            
            // The handle from this call is used by every later device call. It is released at the
            // end of either path.
            IntPtr ptr = Sys.HS_Device_Create(DeviceIP);

            Console.WriteLine("Module Name= " + Sys.HS_GetModelName(ptr));
            Console.WriteLine("HSDAQ Ver= " + Sys.GetSDKVersion());
            Console.WriteLine("HSDAQNet Ver= " + Sys.GetHSDAQNetVersion());
            Console.WriteLine("Firmware Ver= " + Sys.GetFirmwareVersion(ptr));

            

            // 設定參數
            short Ch = 4;
            short Chs_List;  //註：bit判斷！
            short Gain = 0;
            short TrigMode = 6;       // Analog threshold trigger 啟動方式，0：an external TTL rising edge trigger; 1：sotware trigger源自軟體驅動的內部通道; 2：a positive threshold trigger from the internal AI channel正面閾值觸發的內部AI通道; 3：a negative threshold trigger from the internal AI channel負面閾值觸發的內部AI通道; 4：a rear edge or level trigger from DI channel DI非正面閾值觸發的內部AI通道; 5同時發生的內部AI channel的正面閾值觸發和TTL trigger; 6同時發生的內部AI channel負面閾值觸發和TTL trigger. Level和Edge是根據Level index（0～3）在EEPROM存儲的相應數據設置
            int sampleRate = 16000;              //  sampling rate（設備的最大總采樣率為800 kS / s. 該default值為10 kHz；單通道可高達800 kS/s的最大采樣率）
            uint targetCnt = 4000;               // total number of scans to be acquired; 採樣周期總數目； 0 = 連續模式；0 = continuous acquisition若系统资源允许 > 0 = 短模式；2^32-1 scans
            
            uint DelayCount = 0;                 // (unit : sampleRate)  extend pre-trig to post-trig
            short Timebase = 0;                  // 時間基底的單位選擇，0：ms；1：μs；2：ns；4：0.25 ns. Note that the default value is 0即：ms
            short ClkCtrl = 0;

            bool ret = HSDAQNet.HSIO.HS_SetAIScanParam(ptr, Ch, Gain, TrigMode, sampleRate, targetCnt, Timebase, ClkCtrl);


            // Reads the scan settings back into the same variables, so later uses of Ch, TrigMode,
            // sampleRate and targetCnt follow the values the device reports, not the ones
            // requested.
            HSDAQNet.HSIO.HS_GetAIScanParam(ptr, ref Ch, ref Gain, ref TrigMode, ref sampleRate, ref targetCnt, ref Timebase, ref ClkCtrl);
            Console.WriteLine("Ch=" + Ch + ",Gain=" + Gain + ",TrigMode=" + TrigMode + ",sampleRate=" + sampleRate + ",targetCnt=" + targetCnt);

            // Bit mask of channels that take part in the analog trigger. The value 2 sets only bit
            // 1, which is AI1.
            Chs_List = 2;                        // AI 通道，bit 0 對應 AI0. Bit 1 對應 AI1, 以此類推. To set the analog trigger level for each AI channel; Ch: from AI0 to AI3
            ReadCount = 0;
            NumberOfScans = 4000;                        // 最多讀取比數
            
            byte[] ranges = { 1, 1, 1, 1 };                 // AI通道增益範圍； The action range of the i-th AI channel to the channel bit allocation in to wChs; Ch: from AI0 to AI3
            float[] levels = { 2, 2, 2, 2 };    //AI對应通道触发级别 V （運算：硬體-5-+5V, 相應為Vo=1.52588e-3xDATAx10-5.0（V））To set the analog trigger level for each AI channel; Ch: from AI0 to AI3
            float[] hysteresis = { 1.5f, 1.5f, 1.5f, 1.5f };    //用于防止假触发遲滯電壓值；To set the analog trigger delay for each AI channel; Ch: from AI0 to AI3
            
            // One slot more than targetCnt. Only targetCnt values are requested from the buffer,
            // so the last slot stays zero.
            float[] fDatas = new float[targetCnt + 1];          // 記錄AI數值
            
            
            // Passing Ch lets the call use the first Ch entries of the ranges, levels and
            // hysteresis arrays. All three arrays hold four values, one for each of AI0 to AI3.
            ret = HSIO.HS_SetAIAnalogTriggerParam(ptr, Chs_List, ranges, levels, hysteresis, Ch, DelayCount, NumberOfScans, 0);
            if (ret)
            {
                ret = HSIO.HS_StartAIScan(ptr);
                if (!ret)
                {
                    Console.WriteLine("Error code2 0x" + ErrHandling.GetLastError().ToString("x8"));
                }
                // Once started, loops until the buffer holds at least targetCnt samples. There is no
                // timeout, so if the trigger never fires the loop polls forever, and a failing status
                // call prints an error on every pass.
                else while (true)
                {
                    ret = HSIO.HS_GetAIBufferStatus(ptr, ref BufferStatus, ref ReadCount);
                    if (ret)
                    {
                        if (ReadCount >= targetCnt)
                        {
                            HSIO.HS_GetAIBuffer(ptr, fDatas, targetCnt);
                            Console.WriteLine("\r\nAP total read = " + ReadCount + "\r\n");
                            break;
                        }

                    }
                    else
                    {
                        Console.WriteLine("Error code3 0x" + ErrHandling.GetLastError().ToString("x8"));
                        
                    }
                }
                // Prints the first 400 values of fDatas, starting a new row after every Ch values.
                // With Ch = 4 that gives 100 rows of four values, assuming Ch read back from the
                // device is not zero, since the modulo would throw on zero.
                for (int LoopCtr = 0; LoopCtr <= 399; LoopCtr++)
                { 
                    if ((LoopCtr + 1) % (Ch) == 0) {
                        Console.Write(fDatas[LoopCtr] + "\r\n");
                    }
                    else {
                        Console.Write(fDatas[LoopCtr] + ",");
                    }
                    
                }


                // Stops the scan before the handle is released. The short sleep leaves a gap
                // between the two calls.
                HSIO.HS_StopAIScan(ptr);
                
                System.Threading.Thread.Sleep(10);     //延遲 10 毫秒
                Sys.HS_Device_Release(ptr);
                
            }
            else {
                Console.WriteLine("Error code1 0x" + ErrHandling.GetLastError().ToString("x8"));
                Sys.HS_Device_Release(ptr);
            }

            
            Console.WriteLine("Press 'Q' to quit program");
            // Ignores every key except Q, whether the run succeeded or failed.
            while (Console.ReadKey(true).Key != ConsoleKey.Q)
            {
            };
        }
  }
}
