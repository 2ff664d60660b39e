using System;
using System.Collections.Generic;
using ZALLETIA.LocatorHub.Client;

namespace ZALLETIA.LocatorHub.Kernal.Geometry
{
    /// <summary>
    /// Static class used to compute distance and angle for
    /// a pair of points and additional geometry calculations.
    /// The algorithmic functions assume the use of the planar geometry.
    /// </summary>
    public static class PlanarGeometry
    {
        /// <summary>
        /// Calculates distance of a line segment geometry and a point on the plane.
        /// </summary>
        /// <param name="lineStart">
        /// Represents the start point of the line segment.
        /// </param>
        /// <param name="lineEnd">
        /// Represents the end point of the line segment.
        /// </param>
        /// <param name="point">
        /// Represents the point on the plane.
        /// </param>
        public static double Distance(
            Point lineStart,
            Point lineEnd,
            Point point)
        {
            return Distance(lineStart.X, lineStart.Y, lineEnd.X, lineEnd.Y, point.X, point.Y);
        }

        /// <summary>
        /// Calculates distance of a line segment geometry and coordinates of a point on the plane.
        /// </summary>
        /// <param name="x1">
        /// Represents the x-coordinate of the line segment start point.
        /// </param>
        /// <param name="y1">
        /// Represents the y-coordinate of the line segment start point.
        /// </param>
        /// <param name="x2">
        /// Represents the x-coordinate of the line segment end point.
        /// </param>
        /// <param name="y2">
        /// Represents the y-coordinate of the line segment end point.
        /// </param>
        /// <param name="x">
        /// Represents the x-coordinate of the point on the plane.
        /// </param>
        /// <param name="y">
        /// Represents the y-coordinate of the point on the plane.
        /// </param>
        public static double Distance(
            double x1,
            double y1,
            double x2,
            double y2,
            double x,
            double y)
        {
            double distance = 0.0;
            double dx = x2 - x1;
            double dy = y2 - y1;

            // A zero-length segment would make T divide by zero, so the distance to the single
            // point is returned instead.
            if (dx == 0.0 && dy == 0.0)
            {
                distance =
                    Math.Sqrt(Math.Pow(x - x1, 2.0) + Math.Pow(y - y1, 2.0));

                return distance;
            }

            // T is the projection of the point onto the segment, as a fraction of the segment's
            // length. For example, with a segment from (0,0) to (10,0) and a point at (4,3), T =
            // 40/100 = 0.4, the foot is (4,0) and the distance is 3.
            double T = ((dx) * (x - x1) + (dy) * (y - y1)) /
                (Math.Pow(dx, 2.0) + Math.Pow(dy, 2.0));

            // When T <= 0 the nearest point is the segment's start. When T >= 1 below, it is the
            // end, so the result is the distance to the segment, not to the infinite line through
            // it.
            if (T <= 0.0)
            {
                distance =
                    Math.Sqrt(Math.Pow(x - x1, 2.0) + Math.Pow(y - y1, 2.0));

                return distance;
            }

            if (T >= 1.0)
            {
                distance =
                    Math.Sqrt(Math.Pow(x - x2, 2.0) + Math.Pow(y - y2, 2.0));

                return distance;
            }

            double xr = T * dx + x1;
            double yr = T * dy + y1;
            distance =
                Math.Sqrt(Math.Pow(x - xr, 2.0) + Math.Pow(y - yr, 2.0));

            return distance;
        }
    }

    /// <summary>
    /// Used to collect all points that connect segments forming a polyline
    /// to form a list of lists of points
    /// </summary>
    public class PolyLine : List<List<Point>>
    {
        public PolyLine()
            : base()
        {

        }

    }
}
