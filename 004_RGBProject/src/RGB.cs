namespace RGBProject
{
    /// <summary>
    /// A colour as red, green and blue fractions from 0 to 1.
    /// </summary>
    public class RGB
    {
        public float Red;
        public float Green;
        public float Blue;
    }
}
