/*
 * Wraps native Windows CE and desktop Windows calls for scheduling an app to run and for
 * converting between calendar times and file times. RunAppAtTime turns a DateTime into the nested
 * SYSTEMTIME, whose fields all live in one 16-byte buffer, and hands that buffer straight to the
 * native scheduler. SYSTEMTIME's properties read and write 2-byte slices of that buffer, and its
 * file-time conversions choose the coredll or kernel32 import at run time from the reported
 * platform. The remaining members are constants for window messaging, FormatMessage, key events
 * and a HAL device-ID control code.
 */
using System;
using System.Runtime.InteropServices;

namespace MMCore
{


    /// <summary>
    /// Groups the native imports, constants and the SYSTEMTIME wrapper; the members are constants,
    /// static imports, static methods or nested types, so callers use them through the class name.
    /// </summary>
    public sealed class MMCore
    {
        /// <summary>Invalid handle value.</summary>
        public const int INVALID_HANDLE_VALUE = -1;
        /// <summary>CLR_INVALID</summary>
        public const UInt32 CLR_INVALID = 0xFFFFFFFF;

        /// <summary>WAIT_OBJECT_0</summary>
        public const UInt32 WAIT_OBJECT_0 = 0;
        /// <summary>WAIT_ABANDONED</summary>
        public const UInt32 WAIT_ABANDONED = 128;
        /// <summary>WAIT_ABANDONED_0</summary>
        public const UInt32 WAIT_ABANDONED_0 = 128;
        /// <summary>WAIT_FAILED</summary>
        public const UInt32 WAIT_FAILED = 0xFFFFFFFF;
        /// <summary>INFINITE</summary>
        public const UInt32 INFINITE = 0xFFFFFFFF;

        #region AppRun

        /// <summary>
        /// SetLastError = true is what lets Marshal.GetLastWin32Error report the native error code
        /// after this call returns.
        /// </summary>
        [DllImport("coredll", SetLastError = true)]
        internal extern static int
            CeRunAppAtEvent(
            string pwszAppName, // can be a MAX_PATH-length Unicode string
            int lWhichEvent
            );

        /// <summary>
        /// lpTime takes the raw 16-byte SYSTEMTIME buffer, so the layout of SYSTEMTIME.flatStruct
        /// must match the native structure exactly.
        /// </summary>
        [DllImport("coredll", SetLastError = true)]
        internal extern static int
            CeRunAppAtTime(
            string pwszAppName, // can be a MAX_PATH-length Unicode string
            byte[] lpTime /*SYSTEMTIME*/ // can be null to clear prior scheduling
            );

        /// <summary>
        /// Only EVENT_PULSE is given a value; EVENT_RESET and EVENT_SET take 2 and 3 by implicit
        /// increment, so reordering the members changes their numbers.
        /// </summary>
        private enum EventFlags : int
        {
            EVENT_PULSE = 1,
            EVENT_RESET,
            EVENT_SET
        }

        /// <summary>
        /// Schedules AppToRun at dt to whole-second precision: milliseconds and day of week go in
        /// as 0, so 10:15:30.750 is scheduled as 10:15:30.000.
        /// </summary>
        public static void RunAppAtTime(string AppToRun, DateTime dt)
        {
            SYSTEMTIME st = new SYSTEMTIME(
                Convert.ToUInt16(dt.Year),
                Convert.ToUInt16(dt.Month),
                Convert.ToUInt16(dt.Day),
                Convert.ToUInt16(dt.Hour),
                Convert.ToUInt16(dt.Minute),
                Convert.ToUInt16(dt.Second));
            // Convert.ToBoolean treats any nonzero return as success; only a zero return leads to
            // the Win32Exception below.
            bool b = Convert.ToBoolean(CeRunAppAtTime(AppToRun, st.ToByteArray()));
            if (!b) throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
        }

        #endregion

        #region Time


        /// <summary>
        /// Holds a native SYSTEMTIME as eight 16-bit fields packed into flatStruct, so the same
        /// object can be passed to native code as a byte array and read as typed fields.
        /// </summary>
        public class SYSTEMTIME
        {
            // There's a mismatch between the CF and FF:  Under the CF, the SYSTEMTIME structure/class
            // is composed purely of eight unsigned shorts.  Under the FF, the structure/class consists
            // of a byte array as well.  To cover our bases on this, we're just going to provide the byte
            // array to define the structure/class and define accessors for this.

            /// <summary>Bits 0-15:  Year</summary>
            protected const int wYearOffset = 0;
            /// <summary>Bits 16-31:  Month</summary>
            protected const UInt16 wMonthOffset = 2;
            /// <summary>Bits 32-47:  DayOfWeek</summary>
            protected const UInt16 wDayOfWeekOffset = 4;
            /// <summary>Bits 48-63:  Day</summary>
            protected const UInt16 wDayOffset = 6;
            /// <summary>Bits 64-79:  Hour</summary>
            protected const UInt16 wHourOffset = 8;
            /// <summary>Bits 80-95:  Minute</summary>
            protected const UInt16 wMinuteOffset = 10;
            /// <summary>Bits 96-111:  Second</summary>
            protected const UInt16 wSecondOffset = 12;
            /// <summary>Bits 112-127:  Milliseconds</summary>
            protected const UInt16 wMillisecondsOffset = 14;

            /// <summary>
            /// Desktop and CE imports share entry-point names but name different libraries;
            /// P/Invoke resolves a library on first call, so the import for the library absent on
            /// the current platform is never bound.
            /// </summary>
            [DllImport("kernel32.dll", EntryPoint = "FileTimeToSystemTime", SetLastError = true)]
            internal static extern int FileTimeToSystemTimePC(ref long lpFileTime, byte[] lpSystemTime);
            [DllImport("kernel32.dll", EntryPoint = "SystemTimeToFileTime", SetLastError = true)]
            internal static extern int SystemTimeToFileTimePC(byte[] lpSystemTime, ref long lpFileTime);

            [DllImport("coredll.dll", EntryPoint = "FileTimeToSystemTime", SetLastError = true)]
            internal static extern int FileTimeToSystemTimeCE(ref long lpFileTime, byte[] lpSystemTime);
            [DllImport("coredll.dll", EntryPoint = "SystemTimeToFileTime", SetLastError = true)]
            internal static extern int SystemTimeToFileTimeCE(byte[] lpSystemTime, ref long lpFileTime);


            /// <summary>
            /// The source array must hold at least 16 bytes, or Buffer.BlockCopy throws
            /// ArgumentException.
            /// </summary>
            public SYSTEMTIME(byte[] bytes) : this(bytes, 0) { }


            /// <summary>
            /// The initializer runs before the body of whichever constructor finally executes, so
            /// every instance gets its own fresh 16-byte buffer.
            /// </summary>
            protected byte[] flatStruct = new byte[16];

            public SYSTEMTIME(byte[] bytes, int offset)
            {
                // offset must leave 16 bytes after it: a 20-byte array works with offset 4, but
                // offset 5 throws.
                Buffer.BlockCopy(bytes, // my source array
                    offset, // copy starting from byte offset of the source array
                    flatStruct, // my dest array
                    0, // copy all source bytes to start at zero in the dest array
                    flatStruct.Length // copies this many bytes
                    );
            }

            /// <summary>
            /// Day of week and milliseconds are forced to 0 so a reused or fresh buffer never keeps
            /// stale values in them.
            /// </summary>
            public SYSTEMTIME(UInt16 year, UInt16 month, UInt16 day, UInt16 hour, UInt16 minute, UInt16 second)
            {
                wYear = year;
                wMonth = month;
                wDayOfWeek = 0;
                wDay = day;
                wHour = hour;
                wMinute = minute;
                wSecond = second;
                wMilliseconds = 0;
            }

            /// <summary>
            /// Returns the live buffer rather than a copy, so writes into the returned array change
            /// this instance's fields.
            /// </summary>
            public byte[] ToByteArray()
            {
                return flatStruct;
            }


            /// <summary>
            /// The unchecked casts differ from FromDateTime's Convert calls only in overflow
            /// checking; every DateTime year, month, day and time field fits in 16 bits, so both
            /// give the same bytes.
            /// </summary>
            public SYSTEMTIME(DateTime dt)
                : this((UInt16)dt.Year, (UInt16)dt.Month, (UInt16)dt.Day, (UInt16)dt.Hour, (UInt16)dt.Minute, (UInt16)dt.Second)
            { }

            /// <summary>
            /// Produces an all-zero buffer; converting it to DateTime throws, because year, month
            /// and day 0 are not valid DateTime values.
            /// </summary>
            public SYSTEMTIME() : this(new byte[16]) { }

            /// <summary>
            /// Can throw ArgumentOutOfRangeException when the stored fields do not form a valid
            /// DateTime.
            /// </summary>
            public static implicit operator DateTime(SYSTEMTIME st)
            {
                return st.ToDateTime();
            }

            /// <summary>
            /// Goes through FileTimeToSystemTime, which picks the library at run time.
            /// </summary>
            public static implicit operator SYSTEMTIME(Int64 FileTime)
            {
                // The new instance exists only to reach the instance method, which builds and
                // returns yet another SYSTEMTIME.
                return new SYSTEMTIME().FileTimeToSystemTime(FileTime);
            }

            public static implicit operator Int64(SYSTEMTIME st)
            {
                // st is both the receiver and the argument; only the argument's buffer is read.
                return st.SystemTimeToFileTime(st);
            }

            /// <summary>
            /// Ignores the receiver's own fields; the native call writes into a new instance's
            /// buffer, and the platform is checked on every call.
            /// </summary>
            public SYSTEMTIME FileTimeToSystemTime(long FileTime)
            {
                SYSTEMTIME st = new SYSTEMTIME();
                if (Environment.OSVersion.Platform == PlatformID.WinCE)
                {
                    FileTimeToSystemTimeCE(ref FileTime, st.flatStruct);
                }
                else
                {
                    FileTimeToSystemTimePC(ref FileTime, st.flatStruct);
                }
                return st;
            }
            

            /// <summary>
            /// A file time counts 100-nanosecond intervals since 1601 UTC. The day-of-week field
            /// plays no part in the conversion, which is why the constructors can leave it 0. A field
            /// out of range throws ArgumentOutOfRangeException.
            /// </summary>
            public Int64 SystemTimeToFileTime(SYSTEMTIME SystemTime)
            {
                // ft is filled by the native call through the ref parameter and stays 0 until
                // then.
                Int64 ft = 0;
                int ok;
                if (Environment.OSVersion.Platform == PlatformID.WinCE)
                {
                    ok = SystemTimeToFileTimeCE(SystemTime.flatStruct, ref ft);
                }
                else
                {
                    ok = SystemTimeToFileTimePC(SystemTime.flatStruct, ref ft);
                }
                // A zero return means the native conversion failed; the exception carries only the
                // parameter name, not the Win32 error code.
                if (ok == 0) throw new ArgumentOutOfRangeException("SystemTime");
                return ft;
            }

            /// <summary>
            /// Lets a SYSTEMTIME be passed wherever a byte buffer is expected, handing over the
            /// same live buffer as ToByteArray.
            /// </summary>
            public static implicit operator byte[](SYSTEMTIME st)
            {
                return st.ToByteArray();
            }

            /// <summary>
            /// Gives the same result as the DateTime constructor, dropping milliseconds, but with
            /// checked conversions.
            /// </summary>
            public static SYSTEMTIME FromDateTime(DateTime dt)
            {
                return new SYSTEMTIME(Convert.ToUInt16(dt.Year), Convert.ToUInt16(dt.Month), Convert.ToUInt16(dt.Day), Convert.ToUInt16(dt.Hour), Convert.ToUInt16(dt.Minute), Convert.ToUInt16(dt.Second));
            }

            public DateTime ToDateTime()
            {
                // Unlike the DateTime-based constructors, this reads milliseconds, and the
                // result's Kind is Unspecified since no kind is given.
                return new DateTime(wYear, wMonth, wDay, wHour, wMinute, wSecond, wMilliseconds);
            }


            /// <summary>
            /// Each field property follows one pattern: the getter decodes 2 bytes at the field's
            /// offset and the setter copies the 2 bytes from BitConverter.GetBytes, both in the
            /// machine's byte order.
            /// </summary>
            public UInt16 wYear
            {
                get
                {
                    return BitConverter.ToUInt16(flatStruct, wYearOffset);
                }
                set
                {
                    byte[] b = BitConverter.GetBytes(value);
                    Buffer.BlockCopy(b, 0, flatStruct, wYearOffset, 2);
                }
            }

            /// <summary>
            /// On a little-endian machine, setting month 12 stores 0x0C at offset 2 and 0x00 at
            /// offset 3.
            /// </summary>
            public UInt16 wMonth
            {
                get
                {
                    return BitConverter.ToUInt16(this.flatStruct, wMonthOffset);
                }
                set
                {
                    byte[] b = BitConverter.GetBytes(value);
                    Buffer.BlockCopy(b, 0, flatStruct, wMonthOffset, 2);

                }
            }

            /// <summary>
            /// Constructors set this to 0; only the native FileTimeToSystemTime path fills in a
            /// real weekday.
            /// </summary>
            public UInt16 wDayOfWeek
            {
                get
                {
                    return BitConverter.ToUInt16(this.flatStruct, wDayOfWeekOffset);
                }
                set
                {
                    byte[] b = BitConverter.GetBytes(value);
                    Buffer.BlockCopy(b, 0, flatStruct, wDayOfWeekOffset, 2);

                }
            }

            public UInt16 wDay
            {
                get
                {
                    return BitConverter.ToUInt16(this.flatStruct, wDayOffset);
                }
                set
                {
                    byte[] b = BitConverter.GetBytes(value);
                    Buffer.BlockCopy(b, 0, flatStruct, wDayOffset, 2);
                }
            }

            public UInt16 wHour
            {
                get
                {
                    return BitConverter.ToUInt16(this.flatStruct, wHourOffset);
                }
                set
                {
                    byte[] b = BitConverter.GetBytes(value);
                    Buffer.BlockCopy(b, 0, flatStruct, wHourOffset, 2);

                }
            }

            public UInt16 wMinute
            {
                get
                {
                    return BitConverter.ToUInt16(this.flatStruct, wMinuteOffset);
                }
                set
                {
                    byte[] b = BitConverter.GetBytes(value);
                    Buffer.BlockCopy(b, 0, flatStruct, wMinuteOffset, 2);
                }
            }

            public UInt16 wSecond
            {
                get
                {
                    return BitConverter.ToUInt16(this.flatStruct, wSecondOffset);
                }
                set
                {
                    byte[] b = BitConverter.GetBytes(value);
                    Buffer.BlockCopy(b, 0, flatStruct, wSecondOffset, 2);
                }
            }

            /// <summary>
            /// The one field ToDateTime reads that the field-based constructors always set to 0.
            /// </summary>
            public UInt16 wMilliseconds
            {
                get
                {
                    return BitConverter.ToUInt16(this.flatStruct, wMillisecondsOffset);
                }
                set
                {
                    byte[] b = BitConverter.GetBytes(value);
                    Buffer.BlockCopy(b, 0, flatStruct, wMillisecondsOffset, 2);
                }
            }



        }

        #endregion

        /// <summary>
        /// Matches the path-length note on the CeRunAppAtEvent and CeRunAppAtTime parameters.
        /// </summary>
        internal const Int32 MAX_PATH = 260;
        internal const int ERROR_NO_MORE_FILES = 18;

        #region Window Messaging

        #region Bitmask values

        /// <summary>NIF constants</summary>
        internal const UInt32 NIF_MESSAGE = 0x00000001;
        /// <summary>NIF constants</summary>
        internal const UInt32 NIF_ICON = 0x00000002;
        /// <summary>NIF constants</summary>
        internal const UInt32 NIF_TIP = 0x00000004;

        /// <summary>NIM constants</summary>
        internal const UInt32 NIM_ADD = 0x00000000;
        /// <summary>NIM constants</summary>
        internal const UInt32 NIM_DELETE = 0x00000002;
        /// <summary>NIM constants</summary>
        internal const UInt32 NIM_MODIFY = 0x00000001;

        /// <summary>Left button down.</summary>
        internal const UInt32 WM_LBUTTONDOWN = 0x0201;

        /// <summary>Messages between WM_USER and 0x7FFF are available for apps to define as they please</summary>
        internal const UInt32 WM_USER = 0x0400;

        /// <summary>MouseProc constant</summary>
        public const UInt32 MK_LBUTTON = 0x0001;
        /// <summary>MouseProc constant</summary>
        public const UInt32 MK_RBUTTON = 0x0002;
        /// <summary>MouseProc constant</summary>
        public const UInt32 MK_SHIFT = 0x0004;
        /// <summary>MouseProc constant</summary>
        public const UInt32 MK_CONTROL = 0x0008;

        #region FormatMessage flags


        /// <summary>
        /// The same values exist both as plain Int32 constants and as members of the flags enum
        /// below, so callers can use either form.
        /// </summary>
        public const Int32 FORMAT_MESSAGE_ALLOCATE_BUFFER = 0x00000100;
        public const Int32 FORMAT_MESSAGE_IGNORE_INSERTS = 0x00000200;
        public const Int32 FORMAT_MESSAGE_FROM_STRING = 0x00000400;
        public const Int32 FORMAT_MESSAGE_FROM_HMODULE = 0x00000800;
        public const Int32 FORMAT_MESSAGE_FROM_SYSTEM = 0x00001000;
        public const Int32 FORMAT_MESSAGE_ARGUMENT_ARRAY = 0x00002000;
        /// <summary>
        /// A mask over the low byte, not a single flag bit like the others.
        /// </summary>
        public const Int32 FORMAT_MESSAGE_MAX_WIDTH_MASK = 0x000000FF;
        /// <summary>
        /// [Flags] lets members combine, e.g. FORMAT_MESSAGE_FROM_SYSTEM |
        /// FORMAT_MESSAGE_IGNORE_INSERTS gives 0x1200.
        /// </summary>
        [Flags]
        public enum FormatMessageFlags
        {
            FORMAT_MESSAGE_ALLOCATE_BUFFER = 0x00000100,
            FORMAT_MESSAGE_IGNORE_INSERTS = 0x00000200,
            FORMAT_MESSAGE_FROM_STRING = 0x00000400,
            FORMAT_MESSAGE_FROM_HMODULE = 0x00000800,
            FORMAT_MESSAGE_FROM_SYSTEM = 0x00001000,
            FORMAT_MESSAGE_ARGUMENT_ARRAY = 0x00002000,
            FORMAT_MESSAGE_MAX_WIDTH_MASK = 0x000000FF,
        }

        #endregion

        #endregion






        /// <summary>
        /// The values are distinct bits (1, 2, 4), so they can be OR-ed into one flags argument.
        /// </summary>
        private enum KEYEVENTS : int
        {
            KEYEVENTF_EXTENDEDKEY = 0x1,
            KEYEVENTF_KEYUP = 0x2,
            KEYEVENTF_SILENT = 0x4,
        }

        #endregion


        #region HARDWARE_INFO

        /// <summary>
        /// These are mutable static fields, not constants, so IOCTL_HAL_GET_DEVICEID is computed
        /// once by the static initializer from whatever they hold at that moment.
        /// </summary>
        internal static int METHOD_BUFFERED = 0;
        internal static int FILE_ANY_ACCESS = 0;
        internal static int FILE_DEVICE_HAL = 0x00000101;
        /// <summary>
        /// Static initializers run in declaration order, so the three fields above must stay
        /// declared first; here 0x101 &lt;&lt; 16 = 0x01010000 and 21 &lt;&lt; 2 = 0x54, giving
        /// 0x01010054.
        /// </summary>
        internal static int IOCTL_HAL_GET_DEVICEID = (FILE_DEVICE_HAL << 16) | (FILE_ANY_ACCESS << 14) | (21 << 2) | METHOD_BUFFERED;

        #endregion

    }
}
