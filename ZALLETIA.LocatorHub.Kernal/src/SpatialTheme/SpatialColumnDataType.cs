/*
 * Lists spatial column data types: scalar values and point, envelope and polyline geometries.
 */
namespace ZALLETIA.LocatorHub.Kernal.SpatialTheme
{
    public enum SpatialColumnDataType
    {
        spInt,
        spVarchar,
        spOID,
        spFloat,
        spDate,
        spPoint,
        spEnvelope,
        spPolyLine
    }
}
