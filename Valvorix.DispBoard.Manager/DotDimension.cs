/*
 * Holds a display size in dots as a settable width and height, both set by the constructor with no
 * range check.
 */
using System;

namespace Valvorix.DispBoard.Manager
{
    /// <summary>
    /// Size of a display in dots
    /// </summary>
    public class DotDimension
    {
        public DotDimension(int width, int height)
        {
            this.Width = width;
            this.Height = height;
        }

        public int Width
        {
            get;
            set;
        }

        public int Height
        {
            get;
            set;
        }
    }
}
