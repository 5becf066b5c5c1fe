using System;

namespace RGBProject
{
    /// <summary>
    /// A colour as hue, saturation and luminosity, each from 0 to 1.
    /// </summary>
    public class HSL
    {
        public float Hue;
        public float Saturation;
        public float Luminosity;

        /// <summary>
        /// The rule of MapGen's BitmapHSL for one colour, as fractions instead of bytes: hue 0,
        /// saturation 0.5 and luminosity 0.4 give red 0.7 and green and blue 0.2.
        /// </summary>
        public RGB ToRGB()
        {
            double grey = this.Luminosity * (1 - this.Saturation);
            RGB rgb = new RGB();
            rgb.Red = (float)(Weight(0.00) * this.Saturation + grey);
            rgb.Green = (float)(Weight(1.00 / 3.00) * this.Saturation + grey);
            rgb.Blue = (float)(Weight(2.00 / 3.00) * this.Saturation + grey);
            return rgb;
        }

        /// <summary>
        /// A channel's weight is 1 within 1/6 of its peak hue and falls linearly to 0 at 1/3 away,
        /// measured round the circle; adding 1.5 keeps the % operand positive for hues of 0 or
        /// more.
        /// </summary>
        private double Weight(double peak)
        {
            double distance = Math.Abs(2 * ((1.50 + this.Hue - peak) % 1) - 1);
            return Math.Min(Math.Max(2 - 3 * distance, 0), 1);
        }
    }
}
