/*
 * Wraps the first pointer position seen, so it can be compared later.
 */
using System.Drawing;

namespace ScreenSaver
{
    class MousePosition
    {
        public Point Value;

        public MousePosition(Point value)
        {
            this.Value = value;
        }
    }
}
