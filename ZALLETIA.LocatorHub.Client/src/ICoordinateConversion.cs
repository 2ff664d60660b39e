using System;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Defines the interface required to do coordinate conversion to meet Client's requested return coordinate system
    /// </summary>
    public interface ICoordinateConversion : IDisposable
    {
        /// <summary>
        /// Both overloads map a shape from the data's coordinate system to the requested return
        /// system.
        /// </summary>
        Point ConvertToCoordinateSystem(Point inPoint, Int32 inDataCoordinateSystem, Int32 inReturnCoordinateSystem);
        Envelope ConvertToCoordinateSystem(Envelope inEnvelope, Int32 inDataCoordinateSystem, Int32 inReturnCoordinateSystem);
    }
}
