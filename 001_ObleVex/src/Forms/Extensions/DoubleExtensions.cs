/*
 * Adds Clamp for doubles; when min exceeds max, the result is max.
 */
using System;
namespace ObleVex.Forms.Extensions
{
    public static class DoubleExtensions
    {
        public static double Clamp(this double self, double min, double max)
        {
            return Math.Min(max, Math.Max(self, min));
        }
    }
}
