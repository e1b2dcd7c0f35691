/*
 * Tests the SYSTEMTIME conversions: DateTime to the 16-byte native layout and back, to and from
 * 100-ns file time, and refusal of invalid or out-of-range dates.
 */
using System;
using Xunit;
using SYSTEMTIME = MMCore.MMCore.SYSTEMTIME;

namespace MMCore.Tests
{
    public class TimeTests
    {
        /// <summary>2000-01-01 00:00:00 as 100-ns ticks since 1601-01-01 UTC.</summary>
        const long Y2K = 125911584000000000;

        [Fact]
        public void DateTimeGoesToTheNativeBytesAndBack()
        {
            DateTime dt = new DateTime(2000, 1, 2, 3, 4, 5);
            byte[] bytes = SYSTEMTIME.FromDateTime(dt);
            // Eight little-endian 16-bit fields: year 0x07D0 = 2000, month 1, day of week 0
            // (Sunday), day 2, hour 3, minute 4, second 5, milliseconds 0.
            Assert.Equal(new byte[] { 0xD0, 0x07, 1, 0, 0, 0, 2, 0, 3, 0, 4, 0, 5, 0, 0, 0 }, bytes);
            DateTime back = new SYSTEMTIME(bytes);
            Assert.Equal(dt, back);
        }

        [Fact]
        public void FileTimeGoesBothWays()
        {
            SYSTEMTIME st = new SYSTEMTIME(new DateTime(2000, 1, 1));
            Assert.Equal(Y2K, (long)st);
            Assert.Equal(Y2K, st.SystemTimeToFileTime(st));

            SYSTEMTIME back = Y2K;
            Assert.Equal(new DateTime(2000, 1, 1), back.ToDateTime());
            Assert.Equal(6, back.wDayOfWeek); // a Saturday
            Assert.Equal(back.ToByteArray(), st.FileTimeToSystemTime(Y2K).ToByteArray());

            // A leap day, late in the day, with milliseconds.
            DateTime leapDay = new DateTime(2024, 2, 29, 23, 59, 58, 500, DateTimeKind.Utc);
            // The 500 milliseconds must survive the round trip through file time.
            SYSTEMTIME late = st.FileTimeToSystemTime(leapDay.ToFileTimeUtc());
            Assert.Equal(leapDay, late.ToDateTime());
            Assert.Equal(leapDay.ToFileTimeUtc(), (long)late);
        }

        [Fact]
        public void InvalidTimesAreRefused()
        {
            Assert.Throws<ArgumentOutOfRangeException>(() => (long)new SYSTEMTIME(2000, 13, 1, 0, 0, 0));
            Assert.Throws<ArgumentOutOfRangeException>(() => (long)new SYSTEMTIME(1900, 2, 29, 0, 0, 0));
            Assert.Throws<ArgumentOutOfRangeException>(() => (long)new SYSTEMTIME(2000, 1, 1, 24, 0, 0));
            // One second before the 1601 file-time epoch, so this time has no file time.
            SYSTEMTIME early = new SYSTEMTIME(1600, 12, 31, 23, 59, 59);
            Assert.Throws<ArgumentOutOfRangeException>(() => early.SystemTimeToFileTime(early));
            // A negative file time gives an all-zero SYSTEMTIME instead of throwing, and a default
            // SYSTEMTIME cannot become a DateTime.
            Assert.Equal(new byte[16], new SYSTEMTIME().FileTimeToSystemTime(-1).ToByteArray());
            Assert.Throws<ArgumentOutOfRangeException>(() => new SYSTEMTIME().ToDateTime());
        }
    }
}
