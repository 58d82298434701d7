/*
 * Value converters that turn a bool binding value into an image. Each class returns its product's
 * normal image for true and its Disabled image for false; ImageConverter returns an OK or NO image
 * instead. Images come from pack URIs into the application's Images folder, and every call builds
 * a new BitmapImage. Each class exposes a shared static Instance. ConvertBack always throws, so
 * these converters work only in one-way bindings.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media.Imaging;



namespace Simple.Wizard.ValueConverters
{
    #region Selection Converter
    /// <summary>
    /// Maps true to Images/OK.png and false to Images/NO.png.
    /// </summary>
    [ValueConversion(typeof(bool), typeof(bool))]
    class ImageConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The value is unboxed straight to bool, so null or a non-bool value throws rather
            // than falling back to the false image.
            if ((bool)value)
            {
                Uri uriSource = new Uri(@"pack://application:,,,/Images/OK.png");
                return new BitmapImage(uriSource);
            }
            Uri uriSource2 = new Uri(@"pack://application:,,,/Images/NO.png");
            return new BitmapImage(uriSource2);
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Any binding that tries to push a value back from the target fails here.
            throw new NotSupportedException("Cannot convert back");
        }
        /// <summary>
        /// One shared instance lets callers reuse a converter instead of constructing one per
        /// binding.
        /// </summary>
        public static ImageConverter Instance = new ImageConverter();
    }

    /// <summary>
    /// Returns SimpleCoversheet.png for true and SimpleCoversheetDisabled.png for false, so one
    /// bool property picks between the two coversheet images.
    /// </summary>
    [ValueConversion(typeof(bool), typeof(bool))]
    class SimpleCoversheet : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if ((bool)value)
            {
                Uri uriSource = new Uri(@"pack://application:,,,/Images/SimpleCoversheet.png");
                return new BitmapImage(uriSource);
            }
            Uri uriSource2 = new Uri(@"pack://application:,,,/Images/SimpleCoversheetDisabled.png");
            return new BitmapImage(uriSource2);
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException("Cannot convert back");
        }
        public static SimpleCoversheet Instance = new SimpleCoversheet();
    }
    /// <summary>
    /// Same pattern for SimpleView: SimpleView.png when the bound value is true,
    /// SimpleViewDisabled.png otherwise.
    /// </summary>
    [ValueConversion(typeof(bool), typeof(bool))]
    class SimpleView : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if ((bool)value)
            {
                Uri uriSource = new Uri(@"pack://application:,,,/Images/SimpleView.png");
                return new BitmapImage(uriSource);
            }
            Uri uriSource2 = new Uri(@"pack://application:,,,/Images/SimpleViewDisabled.png");
            return new BitmapImage(uriSource2);
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException("Cannot convert back");
        }
        public static SimpleView Instance = new SimpleView();
    }

    /// <summary>
    /// JalnoNix.png for true, JalnoNixDisabled.png for false; like the others, it throws on a null
    /// or non-bool value.
    /// </summary>
    [ValueConversion(typeof(bool), typeof(bool))]
    class JalnoNix : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if ((bool)value)
            {
                Uri uriSource = new Uri(@"pack://application:,,,/Images/JalnoNix.png");
                return new BitmapImage(uriSource);
            }
            Uri uriSource2 = new Uri(@"pack://application:,,,/Images/JalnoNixDisabled.png");
            return new BitmapImage(uriSource2);
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException("Cannot convert back");
        }
        public static JalnoNix Instance = new JalnoNix();
    }

    /// <summary>
    /// SimpleQB.png for true, SimpleQBDisabled.png for false.
    /// </summary>
    [ValueConversion(typeof(bool), typeof(bool))]
    class SimpleQB : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if ((bool)value)
            {
                Uri uriSource = new Uri(@"pack://application:,,,/Images/SimpleQB.png");
                return new BitmapImage(uriSource);
            }
            Uri uriSource2 = new Uri(@"pack://application:,,,/Images/SimpleQBDisabled.png");
            return new BitmapImage(uriSource2);
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException("Cannot convert back");
        }
        public static SimpleQB Instance = new SimpleQB();
    }

    /// <summary>
    /// SimpleSend.png for true, SimpleSendDisabled.png for false.
    /// </summary>
    [ValueConversion(typeof(bool), typeof(bool))]
    class SimpleSend : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if ((bool)value)
            {
                Uri uriSource = new Uri(@"pack://application:,,,/Images/SimpleSend.png");
                return new BitmapImage(uriSource);
            }
            Uri uriSource2 = new Uri(@"pack://application:,,,/Images/SimpleSendDisabled.png");
            return new BitmapImage(uriSource2);
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException("Cannot convert back");
        }
        public static SimpleSend Instance = new SimpleSend();
    }

    /// <summary>
    /// SimpleExport.png for true, SimpleExportDisabled.png for false; each image must exist as a
    /// resource under Images or the pack URI cannot be resolved.
    /// </summary>
    [ValueConversion(typeof(bool), typeof(bool))]
    class SimpleExport : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if ((bool)value)
            {
                Uri uriSource = new Uri(@"pack://application:,,,/Images/SimpleExport.png");
                return new BitmapImage(uriSource);
            }
            Uri uriSource2 = new Uri(@"pack://application:,,,/Images/SimpleExportDisabled.png");
            return new BitmapImage(uriSource2);
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException("Cannot convert back");
        }
        public static SimpleExport Instance = new SimpleExport();
    }
    #endregion
}
