/*
 * Image converter whose string form only says whether an image is set, giving the localized none
 * or image text instead of image data; it also reports no sub-properties, so a property grid
 * cannot expand the image.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using SimpleCoversheet.Controls.Localization;
using System.Globalization;

namespace SimpleCoversheet.Controls.TypeConverters
{
    public class ImageTypeConverter : ImageConverter
    {
        public readonly string ImageNone = ControlsLocalizer.Common_None;
        public readonly string ImageExists = ControlsLocalizer.Common_Image;

        public ImageTypeConverter()
            : base()
        {
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string))
            {
                // Any non-null value counts as an image; its contents are not inspected.
                if (value != null)
                {
                    return ImageExists;
                }
                else
                {
                    return ImageNone;
                }
            }
            
            // Other destination types go through the base image conversion unchanged.
            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override bool GetPropertiesSupported(ITypeDescriptorContext context)
        {
            return false;
        }
        
    }
}
