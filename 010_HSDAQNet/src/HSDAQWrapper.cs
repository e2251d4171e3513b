/*
 * Declares bindings to the native HSDAQ.dll for a data acquisition device, grouped by area into
 * static classes, together with managed overloads that handle text conversion. HS_Device_Create
 * turns a connection string into an IntPtr handle, and every device call then takes that handle
 * until HS_Device_Release. Text goes to native code through MISC.AnsiString. Text comes back
 * through fixed-size byte buffers that the native side fills and MISC.WideString decodes. Failures
 * show up as false or count results, and ErrHandling.GetLastError supplies the reason as an
 * ErrCode value.
 */
using System;
using System.Runtime.InteropServices;

namespace HSDAQNet {
    /// <summary>
    /// The string-returning methods share names with the externs but take different parameter
    /// types, so overload resolution chooses the managed wrapper. Each wrapper allocates a zeroed
    /// buffer, passes it to the extern, and then decodes it.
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

        /// <summary>
        /// Reports the version of this managed assembly from its metadata, not the version of
        /// HSDAQ.dll; Version.ToString joins its defined parts with dots.
        /// </summary>
        public static string GetHSDAQNetVersion()
        {
            return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
        }

        public static string GetSDKVersion()
        {
            // 0x20 bytes hold 16 UTF-16 characters including the terminator. The int result of the
            // extern is not used; only the buffer contents are returned.
            byte[] sdk_version = new byte[0x20];
            GetSDKVersion(sdk_version);

            return MISC.WideString(sdk_version);
        }

        public static string GetFirmwareVersion(IntPtr hobj)
        {
            // 0x80 bytes hold 64 UTF-16 characters, so at most 63 characters of text fit before
            // the terminating NUL.
            byte[] cpu_version = new byte[0x80];
            GetFirmwareVersion(hobj, cpu_version);

            return MISC.WideString(cpu_version);
        }

        public static string GetHWFirmwareVersion(IntPtr hobj)
        {
            byte[] HWver = new byte[0x80];
            // The bool result is not checked. If the native call leaves the buffer all zeros, the
            // first character is NUL at index 0 and WideString returns an empty string.
            GetHWFirmwareVersion(hobj, HWver);
            return MISC.WideString(HWver);
        }

        /// <summary>
        /// The string overload converts the text to NUL-terminated ANSI bytes before the call. Pass
        /// the returned handle to the other device methods and finally to HS_Device_Release.
        /// </summary>
        public static IntPtr HS_Device_Create(string ConnectionString)
        {
            return HS_Device_Create(MISC.AnsiString(ConnectionString));
        }

        public static string HS_GetModelName(IntPtr hobj)
        {
            byte[] ModelName = new byte[0x80];
            HS_GetModelName(hobj, ModelName);
            // WideString has already cut the text at the first NUL. Trim then removes leading and
            // trailing whitespace from the name.
            return MISC.WideString(ModelName).Replace("\0", "").Trim();
        }
    }

    /// <summary>
    /// Text conversions for the native calls: text goes in as NUL-terminated ANSI bytes and comes
    /// back as UTF-16LE characters in a buffer that native code fills.
    /// </summary>
    public class MISC {
        public static string WideString(byte[] buffer)
        {
            // Encoding.Unicode is UTF-16 little-endian, so each byte pair becomes one character;
            // for example, a 0x80-byte buffer decodes to 64 characters before the cut.
            string text = System.Text.Encoding.Unicode.GetString(buffer);
            // The text ends at the first NUL; what follows it is unused buffer.
            int end = text.IndexOf('\0');
            return end < 0 ? text : text.Substring(0, end);
        }

        public static byte[] AnsiString(string text)
        {
            // The NUL is appended before encoding, so the array ends in a zero byte; "abc" becomes
            // four bytes. Encoding.Default is the system ANSI code page on .NET Framework and
            // UTF-8 on .NET Core and later.
            return System.Text.Encoding.Default.GetBytes(text + "\0");
        }
    }

    /// <summary>
    /// Call this right after a native method reports failure, then cast the uint to ErrCode to
    /// compare it. Every ErrCode value fits below 2^31.
    /// </summary>
    public class ErrHandling {
        /// <summary>
        /// The ErrCode of the last native call that failed.
        /// </summary>
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetLastError")]
        public static extern uint GetLastError();
    }

    /// <summary>
    /// Analog input scan. Counts are in values; a scan is one value from each scanned channel.
    /// </summary>
    public class HSIO {
        /// <summary>
        /// Parameters are passed by value. HS_GetAIScanParam reads the same settings back in the
        /// same order through ref arguments, which must be initialised before the call.
        /// </summary>
        [DllImport("HSDAQ.dll", EntryPoint = "HS_SetAIScanParam")]
        public static extern bool HS_SetAIScanParam(IntPtr hobj, short chCnt, short gain, short trigMode, int sampleRate, uint targetCnt, short DataTransMethod, short AutoRun);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetAIScanParam")]
        public static extern bool HS_GetAIScanParam(IntPtr hobj, ref short chCnt, ref short gain, ref short trigMode, ref int sampleRate, ref uint targetCnt, ref short DataTransMethod, ref short AutoRun);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_StartAIScan")]
        public static extern bool HS_StartAIScan(IntPtr hobj);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_StopAIScan")]
        public static extern bool HS_StopAIScan(IntPtr hobj);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetAIBufferStatus")]
        public static extern bool HS_GetAIBufferStatus(IntPtr hobj, ref ushort BufferStatus, ref uint dataCount);
        /// <summary>
        /// Only the array pointer reaches native code and its length is not passed, so count must
        /// not exceed buffer.Length.
        /// </summary>
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetAIBuffer")]
        public static extern uint HS_GetAIBuffer(IntPtr hobj, float[] buffer, uint count);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetTotalSamplingStatus")]
        public static extern bool HS_GetTotalSamplingStatus(IntPtr hobj, ref uint totalCount, ref uint status);
        /// <summary>
        /// ranges, levels and hysteresis are passed as bare pointers, and chCnt is the only length
        /// given. Each array therefore needs at least chCnt elements.
        /// </summary>
        [DllImport("HSDAQ.dll", EntryPoint = "HS_SetAIAnalogTriggerParam")]
        public static extern bool HS_SetAIAnalogTriggerParam(IntPtr hobj, short chMask, byte[] ranges, float[] levels, float[] hysteresis, short chCnt, uint delayCount, uint scans, int reserved);
    }

    /// <summary>
    /// The code parameter is a plain int, so callers cast a ConfigCode member; for example,
    /// (int)ConfigCode.IO_CONFIG is 1.
    /// </summary>
    public class Config {
        [DllImport("HSDAQ.dll", EntryPoint = "HS_ReadGainOffset")]
        public static extern bool HS_ReadGainOffset(IntPtr hobj, int ch, int gainCode, ref ushort gain, ref short offset);
        /// <summary>
        /// code is a ConfigCode value.
        /// </summary>
        [DllImport("HSDAQ.dll", EntryPoint = "HS_SetConfig")]
        public static extern bool HS_SetConfig(IntPtr hobj, int code, int ch, int value);
        /// <summary>
        /// The setting is written back through value, so read it only when the call returns true.
        /// </summary>
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetConfig")]
        public static extern bool HS_GetConfig(IntPtr hobj, int code, int ch, ref int value);
    }

    public class IO {
        /// <summary>
        /// DI and DO are each a 64-bit word filled in one call. WriteDO replaces the whole output
        /// word rather than a single bit.
        /// </summary>
        [DllImport("HSDAQ.dll", EntryPoint = "HS_ReadDIO")]
        public static extern bool ReadDIO(IntPtr hobj, ref ulong DI, ref ulong DO);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_WriteDO")]
        public static extern bool WriteDO(IntPtr hobj, ulong DO);
    }

    /// <summary>
    /// The device's data logger and its log files. Handles from HS_LogFile_Open_byIndex must be
    /// freed with HS_LogFile_Close.
    /// </summary>
    public class DATALOG {
        /// <summary>
        /// The byte[] externs expect NUL-terminated ANSI text, and the string overloads below
        /// produce it through MISC.AnsiString.
        /// </summary>
        [DllImport("HSDAQ.dll", EntryPoint = "HS_StartLogger")]
        public static extern bool HS_StartLogger(IntPtr hobj, byte[] folder, int fileCount, int fileType);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_StopLogger")]
        public static extern bool HS_StopLogger(IntPtr hobj);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetAllLogFiles")]
        public static extern int HS_GetAllLogFiles(byte[] folder, int fileType);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_LogFile_Open_byIndex")]
        public static extern IntPtr HS_LogFile_Open_byIndex(int index, byte[] path);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_LogFile_Close")]
        public static extern bool HS_LogFile_Close(IntPtr hlog);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetLogFile_AIScanConfigInfo")]
        public static extern bool HS_GetLogFile_AIScanConfigInfo(IntPtr hlog, ref short chCnt, ref short gain, ref short trigMode, ref int sampleRate, ref short DataTransMethod, ref short AutoRun);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetLogFile_GainOffset")]
        public static extern bool HS_GetLogFile_GainOffset(IntPtr hlog, int ch, int gainCode, ref ushort gain, ref short offset);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetLogFileInfo")]
        public static extern bool HS_GetLogFileInfo(IntPtr hlog, byte[] fileName, ref uint fileSize, ref int fileType, ref int DataTransMethod);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetLogFile_AIScanSampleInfo")]
        public static extern bool HS_GetLogFile_AIScanSampleInfo(IntPtr hlog, ref uint sampleCount, byte[] dataTime, byte[] startTime);
        /// <summary>
        /// start and count select which values to read, and data must hold at least count elements.
        /// The Hex variant fills an int array instead of a float array.
        /// </summary>
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetLogFile_AIData")]
        public static extern uint HS_GetLogFile_AIData(IntPtr hlog, uint start, uint count, float[] data);
        [DllImport("HSDAQ.dll", EntryPoint = "HS_GetLogFile_AIDataHex")]
        public static extern uint HS_GetLogFile_AIDataHex(IntPtr hlog, uint start, uint count, int[] data);

        public static bool HS_StartLogger(IntPtr hobj, string folder, int fileCount, int fileType)
        {
            return HS_StartLogger(hobj, MISC.AnsiString(folder), fileCount, fileType);
        }

        public static int HS_GetAllLogFiles(string folder, int fileType)
        {
            return HS_GetAllLogFiles(MISC.AnsiString(folder), fileType);
        }

        /// <summary>
        /// path is assigned from the buffer whatever handle comes back, so it is overwritten even
        /// when opening fails.
        /// </summary>
        public static IntPtr HS_LogFile_Open_byIndex(int index, ref string path)
        {
            // 0x400 bytes holds a path of up to 511 two-byte characters.
            byte[] buffer = new byte[0x400];
            IntPtr hlog = HS_LogFile_Open_byIndex(index, buffer);
            path = MISC.WideString(buffer);
            return hlog;
        }

        public static bool HS_GetLogFileInfo(IntPtr hlog, ref string fileName, ref uint fileSize, ref int fileType, ref int DataTransMethod)
        {
            // fileName is assigned from the buffer before ok is returned, whether or not the call
            // succeeded.
            byte[] buffer = new byte[0x400];
            bool ok = HS_GetLogFileInfo(hlog, buffer, ref fileSize, ref fileType, ref DataTransMethod);
            fileName = MISC.WideString(buffer);
            return ok;
        }

        public static bool HS_GetLogFile_AIScanSampleInfo(IntPtr hlog, ref uint sampleCount, ref string dataTime, ref string startTime)
        {
            // Separate 0x80-byte buffers keep the two strings apart, and each holds up to 63
            // characters.
            byte[] dataBuffer = new byte[0x80];
            byte[] startBuffer = new byte[0x80];
            bool ok = HS_GetLogFile_AIScanSampleInfo(hlog, ref sampleCount, dataBuffer, startBuffer);
            dataTime = MISC.WideString(dataBuffer);
            startTime = MISC.WideString(startBuffer);
            return ok;
        }
    }

    /// <summary>
    /// Members without an explicit value take the previous value plus one, so AI_FILTER_AVERAGING
    /// is 2.
    /// </summary>
    public enum HSDAQIOPara
    {
        HSDAQ_CONNECT_TIMEOUT = 1,
        AI_FILTER_AVERAGING,
    }

    /// <summary>
    /// LOGFILEMAXSIZE follows LOGFOLDERTYPE and is therefore 2.
    /// </summary>
    public enum DataLogPara
    {
        LOGFOLDERTYPE = 1,
        LOGFILEMAXSIZE,
    }

    public delegate void CallBackFun(uint Param, uint Param2);

    /// <summary>
    /// Value 3 is skipped. EACH_CH_TYPE follows EACH_CH_ENABLE and is 8.
    /// </summary>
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
        /// <summary>
        /// RMS_TRANSFER_RATE follows RMS_SOURCE_BASE and is 1.
        /// </summary>
        RMS_SOURCE_BASE = 0,
        RMS_TRANSFER_RATE
    }

    /// <summary>
    /// Unassigned members count up from the last explicit value. For example,
    /// HS_ERR_DEVICE_READ_TIMEOUT is 0x17002, HS_ERR_DEVICE_OPEN_FAILED is 0x17006,
    /// HS_ERR_DEVICE_DATA_CONNECT is 0x1700b, HS_ERR_IO_CHANNEL_OUT_OF_RANGE is 0x18008 and
    /// HS_ERR_IO_OPERATION_MODE is 0x1800c.
    /// </summary>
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
