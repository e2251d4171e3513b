using System;
using System.Security.Policy;
using System.Runtime.InteropServices;

namespace HSDAQNet {
    /// <summary>
    /// Managed entry points for the native HSDAQ library. Handles returned by HS_Device_Create are
    /// passed as hobj to the other calls and must be freed with HS_Device_Release.
    /// </summary>
    public class Sys {
        public const int PAC_PARALLEL = 0x80;
        public const int PAC_PARALLEL_RW = 0x81;
        public const int PAC_SCAN = 0x40;
        public const int PAC_DI32 = 0xE3;
        public const int PAC_32BIT = 0x20;
        public const int PAC_DO32 = 0xE0;
        public const int PAC_DI16DO16 = 0xE2;
        public const int PAC_DI16 = 0xC3;
        public const int PAC_DO16 = 0xC0;
        public const int PAC_DI8DO8 = 0xC2;
        public const int PAC_8K = 8000;

        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetSDKVersion")]
        public static extern int GetSDKVersion(byte[] sdk_version);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_Reboot")]
        public static extern void Reboot(IntPtr hobj);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetFirmwareVersion")]
        public static extern void GetFirmwareVersion(IntPtr hobj, byte[] cpu_version);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetHWFirmwareVersion")]
        public static extern bool GetHWFirmwareVersion(IntPtr hobj, byte[] HWver);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_Device_Create")]
        public static extern IntPtr HS_Device_Create(byte[] ConnectionString);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_Device_Release")]
        public static extern bool HS_Device_Release(IntPtr hobj);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetModelName")]
        public static extern bool HS_GetModelName(IntPtr hobj, byte[] ModelName);

        public static string GetHSDAQNetVersion()
        {
            return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
        }

        public static string GetSDKVersion()
        {
            // The native call writes into this buffer, so it must be at least as large as the
            // native side fills; 0x20 bytes holds 16 two-byte characters.
            byte[] sdk_version = new byte[0x20];
            // The int result is discarded, so on failure the buffer stays zeroed and the decoded
            // string reflects that.
            GetSDKVersion(sdk_version);

            string sVersion = MISC.WideString(sdk_version);
            return sVersion;
        }

        public static string GetFirmwareVersion(IntPtr hobj)
        {
            // 0x80 bytes, or 64 two-byte characters, sized for the native writer; the same size is
            // used for the hardware version and model name.
            byte[] cpu_version = new byte[0x80];
            // This import returns nothing, so a failed read can only show up as buffer content.
            GetFirmwareVersion(hobj, cpu_version);

            string sVersion = MISC.WideString(cpu_version);
            return sVersion;
        }

        public static string GetHWFirmwareVersion(IntPtr hobj)
        {
            byte[] HWver = new byte[0x80];
            // The bool result is ignored; the text is decoded from whatever the buffer holds.
            GetHWFirmwareVersion(hobj, HWver);
            return MISC.WideString(HWver);
        }

        public static IntPtr HS_Device_Create(string ConnectionString)
        {
            // The connection string goes to native code as ANSI bytes, while version and model
            // text come back as wide characters.
            return HS_Device_Create(MISC.AnsiString(ConnectionString));
        }

        public static string HS_GetModelName(IntPtr hobj)
        {
            byte[] ModelName = new byte[0x80];
            HS_GetModelName(hobj, ModelName);
            // Null characters are stripped and whitespace trimmed, so an empty or partly filled
            // buffer yields a shorter string without trailing nulls.
            return MISC.WideString(ModelName).Replace("\0", "").Trim();
        }
    }

    public enum HSDAQIOPara
    {
        HSDAQ_CONNECT_TIMEOUT = 1,
        AI_FILTER_AVERAGING,
    }

    public enum DataLogPara
    {
        LOGFOLDERTYPE = 1,
        LOGFILEMAXSIZE,
    }

    /// <summary>
    /// Native callbacks can fire at any time; callers must keep a reference to the delegate so it
    /// is not collected while native code holds it.
    /// </summary>
    public delegate void CallBackFun(uint Param, uint Param2);

    public enum ConfigCode
    {
        BOARD_CONFIG = 0x000,
        IO_CONFIG = 0x001,
        HSDAQ_CONFIG = 0x002,
        DATALOG_CONFIG = 0x004,
        DATA_RESPONSE_CONFIG = 0x005,
        RMS_EXT_DEVICE_GAIN = 0x006,
        EACH_CH_ENABLE = 0x007,
        EACH_CH_TYPE,
    }

    public enum RMSPara
    {
        RMS_SOURCE_BASE = 0,
        RMS_TRANSFER_RATE
    }

    public enum ErrCode
    {
        HS_ERR_SUCCESS = 0,
        HS_ERR_UNKNOWN = 1,
        HS_ERR_UNKNOWN_MODULE = 0x13003,
        HS_ERR_INVALID_MAC = 0x13004,
        HS_ERR_FUNCTION_NOT_SUPPORT = 0x13006,
        HS_ERR_MODULE_UNEXISTS = 0x13007,
        HS_ERR_FUNCTION_REPEAT_CALLED = 0x13009,
        HS_ERR_INVALID_HANDLE_VALUE = 0x1300a,
        HS_ERR_DEVICE_IO_CONTROL = 0x1300b,
        HS_ERR_INVALID_PARAMETER = 0x1300c,
        HS_ERR_SDK_LOADING = 0x1300d,
        HS_ERR_MEMORY_ALLOCATED = 0x1300e,
        HS_ERR_MEMORY_INVALID_SIZE = 0x14008,
        HS_ERR_WDT_INVALID_VALUE = 0x15001,
        HS_ERR_WDT_UNEXIST = 0x15002,
        HS_ERR_WDT_BASE_NOT_SET = 0x15003,
        HS_ERR_WDT_OS_FOR_OS_STARTUP = 0x15004,
        HS_ERR_DEVICE_CHECKSUM = 0x17001,
        /// <summary>
        /// Implicit members count up from the last explicit value, so this is 0x17002 and the next
        /// is 0x17003; inserting a member here shifts every later code.
        /// </summary>
        HS_ERR_DEVICE_READ_TIMEOUT,
        HS_ERR_DEVICE_RESPONSE,
        HS_ERR_DEVICE_UNDER_INPUT_RANGE,
        HS_ERR_DEVICE_EXCEED_INPUT_RANGE,
        HS_ERR_DEVICE_OPEN_FAILED,
        HS_ERR_DEVICE_INVALID_VALUE = 0x17008,
        HS_ERR_DEVICE_INTERNAL_BUFFER_OVERFLOW,
        HS_ERR_DEVICE_SEND,
        HS_ERR_DEVICE_DATA_CONNECT,
        HS_ERR_IO_NOT_SUPPORT = 0x18001,
        HS_ERR_IO_ID,
        HS_ERR_IO_SLOT,
        HS_ERR_IO_CHANNEL,
        HS_ERR_IO_GAIN,
        HS_ERR_IO_INT_MODE,
        HS_ERR_IO_VALUE_OUT_OF_RANGE,
        HS_ERR_IO_CHANNEL_OUT_OF_RANGE,
        HS_ERR_IO_DO_CANNOT_OVERWRITE = 0x1800a,
        HS_ERR_IO_AO_CANNOT_OVERWRITE,
        HS_ERR_IO_OPERATION_MODE,
    }
}
