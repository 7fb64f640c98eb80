/*
 * Small helpers for dates, numbers and conversions between bytes and streams. Tools exposes some
 * of them as extension methods.
 */
using System;
using System.IO;

namespace DORVOLIO
{
    public class 工具
    {
        public static bool IsDate(string 文字)
        {
            // Parsing uses the current culture, so what counts as a date depends on the device's
            // settings.
            return DateTime.TryParse(文字, out _);
        }
    }

    public class 转换
    {
        public static Stream BytesToStream(byte[] bytes)
        {
            // A null array gives a null stream, which the profile uses for a missing photo.
            return bytes == null ? null : new MemoryStream(bytes);
        }

        public static byte[] StreamToBytes(Stream stream)
        {
            // A seekable stream is rewound, so all of it is copied even if it was already read. A
            // stream that can't seek is copied from its current position.
            if (stream.CanSeek) stream.Position = 0;
            using (var ms = new MemoryStream())
            {
                stream.CopyTo(ms);
                return ms.ToArray();
            }
        }

        public static string ConvDate(DateTime 日期)
        {
            // The month and day are always two digits.
            return 日期.ToString("yyyy-MM-dd");
        }
    }

    public static class Tools
    {
        public static bool IsDate(this string 文字) => 工具.IsDate(文字);

        /// <summary>
        /// Parsing uses the current culture, and a null or empty string is not numeric.
        /// </summary>
        public static bool IsNumeric(this string 文字) => double.TryParse(文字, out _);

        public static Stream BytesToStream(this byte[] bytes) => 转换.BytesToStream(bytes);
    }
}
