/*
 * Converts a base64 string from a binding into a Xamarin.Forms ImageSource, and only in one
 * direction, since ConvertBack always throws.
 */
using System;
using System.Globalization;
using System.IO;
using System.Text;
using Xamarin.Forms;

namespace ObleVex.Code
{
    class ConverterBase64ImageSource : IValueConverter
    {
        object IValueConverter.Convert(
                object value,
                Type targetType,
                object parameter,
                CultureInfo culture
                )
        {
            // A non-string value makes the cast throw, and text that is not valid base64 makes
            // FromBase64String throw.
            var base64 = (string)value;

            if (base64 == null) return null;

            var imageBytes = Convert.FromBase64String(base64);

            // Each call of the factory opens a new MemoryStream over the same decoded bytes, so
            // the image can be read again.
            return ImageSource.FromStream(() => new MemoryStream(imageBytes));
        }

        object IValueConverter.ConvertBack(
                    object value,
                    Type targetType,
                    object parameter,
                    CultureInfo culture
                    )
        {
            throw new NotSupportedException();
        }
    }
}
