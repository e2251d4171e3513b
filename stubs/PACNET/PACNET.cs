// Stand-in for PACNET, the device maker's .NET library for its I/O modules, and for the I-7088 PWM
// module that 004 and 008 reach through it over a serial port: neither the library, nor a serial
// port, nor the module is here. This is not the maker's code; it holds only what those programs
// call. The simulated module answers at remote address 1 on any well-formed port setting. Its PWM
// channel 0 is wired to the external trigger/clock input of the device that stubs/HSDAQ simulates:
// starting that channel hands the pulse train to that stand-in, stopping it ends the train.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace PACNET
{
    public enum ErrCode
    {
        NoError = 0,
        InvalidPortSetting,
        InvalidHandle,
        ModuleNotFound,
        InvalidChannel,
        InvalidValue,
    }

    public static class ErrHandling
    {
        internal static ErrCode lastError;

        public static uint GetLastError()
        {
            return (uint)lastError;
        }

        internal static bool Fail(ErrCode code)
        {
            lastError = code;
            return false;
        }
    }

    public static class PAC_IO
    {
        // A remote module is named by its address in the slot's low byte with this flag above it.
        const int REMOTE = 0x100;

        public static int PAC_REMOTE_IO(int address)
        {
            return REMOTE | (address & 0xFF);
        }

        internal static bool IsI7088(int slot)
        {
            return slot == PAC_REMOTE_IO(1);
        }
    }

    public static class UART
    {
        internal static readonly Dictionary<IntPtr, PWM.Channel[]> ports = new Dictionary<IntPtr, PWM.Channel[]>();
        static int nextHandle = 1;

        /// <summary>
        /// Opens a port from a setting such as "COM13,9600,N,8,1": port, baud, parity, data bits,
        /// stop bits. Returns (IntPtr)(-1) for any other text.
        /// </summary>
        public static IntPtr Open(string setting)
        {
            if (setting == null || !Regex.IsMatch(setting, @"^COM[1-9]\d*,[1-9]\d*,[NEOMS],[5-8],(1|1\.5|2)$"))
            {
                ErrHandling.Fail(ErrCode.InvalidPortSetting);
                return (IntPtr)(-1);
            }
            IntPtr handle = (IntPtr)nextHandle++;
            PWM.Channel[] channels = new PWM.Channel[PWM.Channels];
            for (int i = 0; i < channels.Length; i++)
            {
                channels[i] = new PWM.Channel();
            }
            ports[handle] = channels;
            return handle;
        }

        public static bool Close(IntPtr handle)
        {
            return ports.Remove(handle) || ErrHandling.Fail(ErrCode.InvalidHandle);
        }
    }

    public static class PWM
    {
        internal const int Channels = 8;

        internal class Channel
        {
            public int Frequency, Mode, PulseCount;
            public bool Running;
        }

        [DllImport("HSDAQ.dll", EntryPoint = "HS_StandIn_PulseTrain")]
        static extern void PulseTrain(double hz, long pulses);

        static Channel Find(IntPtr handle, int slot, int ch)
        {
            Channel[] channels;
            if (!UART.ports.TryGetValue(handle, out channels))
            {
                ErrHandling.Fail(ErrCode.InvalidHandle);
                return null;
            }
            if (!PAC_IO.IsI7088(slot))
            {
                ErrHandling.Fail(ErrCode.ModuleNotFound);
                return null;
            }
            if (ch < 0 || ch >= Channels)
            {
                ErrHandling.Fail(ErrCode.InvalidChannel);
                return null;
            }
            return channels[ch];
        }

        public static bool SetPWMFrequency(IntPtr handle, int slot, int ch, int hz)
        {
            Channel channel = Find(handle, slot, ch);
            if (channel == null)
            {
                return false;
            }
            if (hz <= 0)
            {
                return ErrHandling.Fail(ErrCode.InvalidValue);
            }
            channel.Frequency = hz;
            return true;
        }

        /// <summary>
        /// Mode 0 sends a burst of the pulse count; mode 1 runs on until stopped.
        /// </summary>
        public static bool SetPWMMode(IntPtr handle, int slot, int ch, int mode)
        {
            Channel channel = Find(handle, slot, ch);
            if (channel == null)
            {
                return false;
            }
            if (mode != 0 && mode != 1)
            {
                return ErrHandling.Fail(ErrCode.InvalidValue);
            }
            channel.Mode = mode;
            return true;
        }

        public static bool SetPWMPulseCount(IntPtr handle, int slot, int ch, int count)
        {
            Channel channel = Find(handle, slot, ch);
            if (channel == null)
            {
                return false;
            }
            if (count < 0)
            {
                return ErrHandling.Fail(ErrCode.InvalidValue);
            }
            channel.PulseCount = count;
            return true;
        }

        /// <summary>
        /// Bit i of channelMask starts channel i; a clear bit stops it.
        /// </summary>
        public static bool SetPWMStart(IntPtr handle, int slot, int channelMask)
        {
            if (Find(handle, slot, 0) == null)
            {
                return false;
            }
            Channel[] channels = UART.ports[handle];
            for (int ch = 0; ch < Channels; ch++)
            {
                bool run = (channelMask >> ch & 1) == 1;
                // Channel 0 is wired to the device's external input.
                if (ch == 0 && run != channels[0].Running)
                {
                    PulseTrain(run ? channels[0].Frequency : 0, channels[0].Mode == 1 ? -1 : channels[0].PulseCount);
                }
                channels[ch].Running = run;
            }
            return true;
        }
    }
}
