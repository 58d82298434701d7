/*
 * Negates a boolean for one-way WPF bindings. Convert requires a bool target type and a value that
 * unboxes to bool; ConvertBack always throws, so a binding cannot write back through it.
 */
using System;
using System.Globalization;
using System.Windows.Data;


namespace Simple.ImageControls
{
    [ValueConversion(typeof(bool), typeof(bool))]
    public 
        class InverseBooleanConverter : IValueConverter
    {
        public object Convert(object value, Type targetType,
            object parameter, CultureInfo culture)
        {
            if (targetType != typeof(bool))
                throw new InvalidOperationException("The target must be a boolean");

            return !(bool)value;
        }

        public object ConvertBack(object value, Type targetType,
            object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
