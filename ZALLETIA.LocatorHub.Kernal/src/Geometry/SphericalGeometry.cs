using System;
using ZALLETIA.LocatorHub.Client;

namespace ZALLETIA.LocatorHub.Kernal.Geometry
{
    public static class SphericalGeometry
    {
        /// <summary>
        /// Earth's mean radius of 6371000 meters.
        /// </summary>
        public const double EarthsMeanRadiusInMeters = 6.371E+06;

        /// <summary>
        /// Calculates inner angle of two points on a sphere using a variation
        /// of the haversine formula.
        /// </summary>
        /// <param name="firstPoint">
        /// Represents the first point on a sphere.
        /// </param>
        /// <param name="secondPoint">
        /// Represents the second point on a sphere.
        /// </param>
        public static double CalculateInnerAngle(
            Point firstPoint,
            Point secondPoint)
        {
            double angle = 0;
            double dphi = ConvertDegreesToRadians(secondPoint.Y - firstPoint.Y);
            double dlambda = ConvertDegreesToRadians(secondPoint.X - firstPoint.X);

            double a =
                (Math.Sin(dphi / 2.0) * Math.Sin(dphi / 2.0)) +
                (Math.Cos(ConvertDegreesToRadians(firstPoint.Y)) *
                 Math.Cos(ConvertDegreesToRadians(secondPoint.Y)) *
                 Math.Sin(dlambda / 2) * Math.Sin(dlambda / 2));

            // Using Atan2 instead of asin keeps the result well conditioned near antipodal points.
            // For example, (0,0) to (90,0) gives a = 0.5, c = pi/2, and 90 degrees.
            double c = 2.0 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1.0 - a));
            angle = ConvertRadiansToDegrees(c);

            return angle;
        }

        /// <summary>
        /// Converts degree to radian for latitudes/longitudes.
        /// </summary>
        /// <param name="angle">The angle to convert.</param>
        public static double ConvertDegreesToRadians(double angle)
        {
            return (angle * Math.PI) / 180.0;
        }

        /// <summary>
        /// Converts radian to degree for latitudes/longitudes.
        /// </summary>
        /// <param name="angle">The angle to convert.</param>
        public static double ConvertRadiansToDegrees(double angle)
        {
            return angle * 180.0 / Math.PI;
        }
    }
}
