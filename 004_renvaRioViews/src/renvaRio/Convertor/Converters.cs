/*
 * Two one-way binding converters: one reports whether a count is above zero, and the other turns a
 * discount into label text. ConvertBack throws in both, so neither can serve a two-way binding.
 */
using System;
using System.Globalization;
using Xamarin.Forms;

namespace renvaRio.Convertor
{
    /// <summary>True when the count is above zero.</summary>
    public class CountToBoolenConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Accepts any numeric type or numeric string; null gives 0, and so false.
            return System.Convert.ToDouble(value) > 0;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    /// <summary>A discount as a label shows it: 50 gives "-50%", no discount gives "".</summary>
    public class FormatDto : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Convert.ToInt32 rounds half to even, so 12.5 becomes 12 and is shown as "-12%".
            int 折扣 = System.Convert.ToInt32(value);
            return 折扣 == 0 ? "" : $"-{折扣}%";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
