/*
 * WPF value converter that turns a bool binding into one of two System.Drawing images. The chosen
 * image is converted to a frozen WPF BitmapImage by writing it as PNG to memory. Non-bool input
 * yields null, and converting back is not supported.
 */
using System;
using System.Windows.Data;
using System.Windows.Media;

namespace Zeiterfassung.DesktopClient.Common
{
    public class BoolToImage : IValueConverter
    {
        public System.Drawing.Image TrueImage { get; set; }
        public System.Drawing.Image FalseImage { get; set; }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (!(value is bool))
                return null;

            if ((bool)value)
                return ToImageSource(TrueImage);
            else
                return ToImageSource(FalseImage);
        }

        /// <summary>
        /// A null image yields null, so an unset TrueImage or FalseImage shows nothing.
        /// </summary>
        private static ImageSource ToImageSource(System.Drawing.Image image)
        {
            if (image == null)
                return null;
            using (var stream = new System.IO.MemoryStream())
            {
                image.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                // Rewind so the decoder reads the PNG that was just written from its start.
                stream.Position = 0;
                var bitmap = new System.Windows.Media.Imaging.BitmapImage();
                bitmap.BeginInit();
                // OnLoad decodes the whole image during EndInit, so the using block can dispose
                // the stream before the bitmap is returned.
                bitmap.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad;
                bitmap.StreamSource = stream;
                bitmap.EndInit();
                // Freezing makes the bitmap read-only, which lets it be used from other threads.
                bitmap.Freeze();
                return bitmap;
            }
        }


        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.NotImplementedException();
        }
    }
}
