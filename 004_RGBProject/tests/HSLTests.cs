/*
 * Checks HSL.ToRGB at channel peaks, between two peaks, across the wrap at hue 1 and at zero
 * saturation, comparing channels within 0.0001.
 */
using RGBProject;
using Xunit;

public class HSLTests
{
    private static RGB ToRGB(float hue, float saturation, float luminosity)
    {
        HSL hsl = new HSL();
        hsl.Hue = hue;
        hsl.Saturation = saturation;
        hsl.Luminosity = luminosity;
        return hsl.ToRGB();
    }

    [Fact]
    public void SaturationBlendsTheHueWithGreyAtTheLuminosity()
    {
        RGB red = ToRGB(0f, 0.5f, 0.4f);
        RGB grey = ToRGB(0.7f, 0f, 0.3f);

        Assert.Equal(new float[] { 0.7f, 0.2f, 0.2f }, new float[] { red.Red, red.Green, red.Blue }, new Near());
        Assert.Equal(new float[] { 0.3f, 0.3f, 0.3f }, new float[] { grey.Red, grey.Green, grey.Blue }, new Near());
    }

    [Fact]
    public void EachChannelPeaksAtItsHueAndFadesOneThirdAway()
    {
        // Saturation 1 makes the grey part 0 whatever the luminosity, so blue at 0.5 still gives
        // pure channels.
        RGB green = ToRGB(1f / 3f, 1f, 0f);
        RGB blue = ToRGB(2f / 3f, 1f, 0.5f);
        // Hue 0.25 is 0.25 from red's peak, halfway from 1/6 to 1/3, so red weighs 0.5.
        RGB between = ToRGB(0.25f, 1f, 0f);
        // Hue 0.95 is 0.05 from red's peak across the wrap and 0.2833 from blue's, so blue is 2 -
        // 3 * 0.5667 = 0.3.
        RGB nearRed = ToRGB(0.95f, 1f, 0f);

        Assert.Equal(new float[] { 0f, 1f, 0f }, new float[] { green.Red, green.Green, green.Blue }, new Near());
        Assert.Equal(new float[] { 0f, 0f, 1f }, new float[] { blue.Red, blue.Green, blue.Blue }, new Near());
        Assert.Equal(new float[] { 0.5f, 1f, 0f }, new float[] { between.Red, between.Green, between.Blue }, new Near());
        Assert.Equal(new float[] { 1f, 0f, 0.3f }, new float[] { nearRed.Red, nearRed.Green, nearRed.Blue }, new Near());
    }

    private class Near : System.Collections.Generic.IEqualityComparer<float>
    {
        public bool Equals(float a, float b)
        {
            return System.Math.Abs(a - b) < 0.0001f;
        }

        public int GetHashCode(float value)
        {
            // A constant hash keeps near but unequal values in one bucket, as Equals treats them
            // as the same.
            return 0;
        }
    }
}
