/*
 * Holds a rectangle as two corner points and computes the point midway between them.
 */
using System.Drawing;
using DraviVo;

namespace alreTra
{
    public class Box
    {

        public PointF TopLeft { get; set; }
        public PointF BottomRight { get; set; }

        // Constructor
        public Box( PointF topLeft, PointF bottomRight)
        {
            TopLeft = topLeft;
            BottomRight = bottomRight;
        }

        public PointF GetCenter()
        {
            // Averages each coordinate: corners (0,0) and (10,4) give center (5,2).
            return new PointF((TopLeft.X + BottomRight.X) / 2, (TopLeft.Y + BottomRight.Y) / 2);
        }


    }
}
