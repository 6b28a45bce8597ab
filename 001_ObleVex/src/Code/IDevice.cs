/*
 * Declares the device-specific services that shared code calls: identifier and version, a
 * mock-location check, distance between two coordinates, text width and height within a given
 * width, an async timer callback, and image resizing.
 */
using System;
using System.Drawing;
using System.Threading.Tasks;

namespace ObleVex.Code
{
    public interface IDevice
    {
        string GetIdentifier();
        string GetVersion();
        bool IsMockLocationEnabled();
        /// <summary>
        /// Takes the first point's latitude and longitude, then the second's.
        /// </summary>
        double GetDistancia(double P1_Latitud, double P1_Longitud, double P2_Latitud, double P2_Longitud);
        int MeasureStringWidth(string text, double width, Xamarin.Forms.Font font);
        int MeasureStringHeight(string text, double width, Xamarin.Forms.Font font);
        void StartTimer(TimeSpan interval, Func<Task<bool>> callback);
        byte[] GetResizedImage(byte[] imageData, float width, float height);
    }
}
