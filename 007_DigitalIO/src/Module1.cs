/*
 * Console test of an ET-7H16's digital I/O. It loops until the typed address passes IsIP, then
 * opens the device with it and prints the SDK and firmware versions. It reads inputs and outputs,
 * waits for a key, writes 3 to the outputs and reads both again. It releases the handle, then
 * waits for Q. The firmware and IO calls take the hDevice from HS_Device_Create, so they sit
 * between create and release.
 */
using System;
using HSDAQNet;

namespace Digital_IO
{
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    internal static class Module1
    {
        public static bool IsIP(string ip)
        {
            return System.Text.RegularExpressions.Regex.IsMatch(ip,
 "^((2[0-4]\\d|25[0-5]|[01]?\\d\\d?)\\.){3}(2[0-4]\\d|25[0-5]|[01]?\\d\\d?)$");
        }

        [STAThread]
        public static void Main()
        {
            bool ipEntered = false;
            bool validIp = false;
            ulong DI;
            ulong DO1;
            bool key = false;
            string ip = "";
            bool quit;
            IntPtr hDevice;
            // ReadDIO takes these by ref, which needs them definitely assigned first.
            DI = 0;
            DO1 = 0;

            while (!ipEntered)
            {
                Console.WriteLine("Please Enter IP!!");
                ip = Console.ReadLine();
                validIp = IsIP(ip);
                if (!validIp)
                {
                    Console.WriteLine("Please enter the correct IP");
                }
                else
                {
                    ipEntered = true;
                    System.Threading.Thread.Sleep(100);
                }
            }
            //連線後會回傳一個hDevice,之後操作都需要hDevice
            hDevice = Sys.HS_Device_Create(ip);
            Console.WriteLine("ET-7H16 Digital I/O Testing");
            Console.WriteLine("HSDAQ SDK Ver= " + Sys.GetSDKVersion().ToString());
            Console.WriteLine("ET7H16 Firmware Ver= " + Sys.GetFirmwareVersion(hDevice).ToString());

            //讀取數位輸出入
            IO.ReadDIO(hDevice, ref DI, ref DO1);
            Console.WriteLine("Read DI=" + DI + " , DO=" + DO1);
            Console.WriteLine("Write 0x3 to Digital output, press any key to continue...");
            // Polls KeyAvailable without reading the key, so the pressed key stays buffered and
            // the ReadKey further down receives it first.
            while (!key)
            {
                if (Console.KeyAvailable)
                {
                    key = true;
                }
            }
            //將數位輸出寫入0x3
            IO.WriteDO(hDevice, 3);
            //再次讀取數位輸出入
            IO.ReadDIO(hDevice, ref DI, ref DO1);
            Console.WriteLine("Read DI=" + DI + " , DO=" + DO1);
            //斷線
            Sys.HS_Device_Release(hDevice);

            Console.WriteLine("Press 'Q' to quit program");
            do
            {
                quit = false;
                ConsoleKeyInfo Key1 = Console.ReadKey(true);
                // Comparing the ConsoleKey name matches the Q key with or without Shift.
                if (Key1.Key.ToString() == "Q")
                {
                    quit = true;
                }
            } while (!quit);
        }
    }
}
