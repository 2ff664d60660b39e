/*
 * Holds XML-serializable point and rectangle values for the locator service, each convertible to
 * and from comma-separated invariant-culture text. Point carries an optional Z that ToString
 * writes only when present. Envelope's Parse and ToString share one order: min X, min Y, max X,
 * max Y. Both Parse methods throw on a wrong number of parts but return null when a part is not a
 * number.
 */
using System;
using System.Globalization;
using System.Xml.Serialization;

namespace ZALLETIA.LocatorHub.Client {
    #region Point
    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    public class Point {
        public Point() { }
        public Point(double inX, double inY) {
            _X = inX;
            _Y = inY;
            // Z stays null for a 2D point, so ToString writes only two values.
            _Z = null;
        }

        public Point(double inX, double inY, double inZ) {
            _X = inX;
            _Y = inY;
            _Z = inZ;
        }

        private double _X;
        public double X {
            get { return _X; }
            set { _X = value; }
        }

        private double _Y;
        public double Y {
            get { return _Y; }
            set { _Y = value; }
        }

        private double? _Z;
        public double? Z {
            get { return _Z; }
            set { _Z = value; }
        }

        /// <summary>
        /// Text is split on commas and read with a dot as the decimal mark, so "1,5,2" gives X=1,
        /// Y=5, Z=2, and a comma used as a decimal separator would change the part count.
        /// </summary>
        public static Point Parse(string inputText) {
            Point returnValue = null;
            string[] components = inputText.Split(',');
            // A wrong part count throws InvalidCastException, while a part that fails to parse
            // falls through and returns null, so callers must handle both outcomes.
            if (components.Length < 2 || components.Length > 3) {
                throw new InvalidCastException();
            }

            double x;
            double y;
            double z;
            // NumberStyles.Float accepts signs, exponents and surrounding whitespace, so " 1e3,
            // -2" gives X=1000, Y=-2.
            if (components.Length == 3) {
                if (double.TryParse(components[0], NumberStyles.Float, CultureInfo.InvariantCulture, out x) && double.TryParse(components[1], NumberStyles.Float, CultureInfo.InvariantCulture, out y) && double.TryParse(components[2], NumberStyles.Float, CultureInfo.InvariantCulture, out z)) {
                    returnValue = new Point(x, y, z);
                }
            } else {
                if (double.TryParse(components[0], NumberStyles.Float, CultureInfo.InvariantCulture, out x) && double.TryParse(components[1], NumberStyles.Float, CultureInfo.InvariantCulture, out y)) {
                    returnValue = new Point(x, y);
                }
            }
            return returnValue;
        }

        public override string ToString() {
            return _X.ToString(CultureInfo.InvariantCulture) + "," + _Y.ToString(CultureInfo.InvariantCulture) +
                (_Z.HasValue ? "," + _Z.Value.ToString(CultureInfo.InvariantCulture) : "");
        }
    }
    #endregion

    #region Envelope
    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    public class Envelope {
        public Envelope() { }
        /// <summary>
        /// Arguments arrive as min X, min Y, max X, max Y, and each is stored in its matching field
        /// despite the different assignment order.
        /// </summary>
        public Envelope(double inMinX, double inMinY, double inMaxX, double inMaxY) {
            _YMin = inMinY;
            _XMax = inMaxX;
            _XMin = inMinX;
            _YMax = inMaxY;
        }

        private double _YMin;
        private double _YMax;
        private double _XMin;
        private double _XMax;

        public double XMin {
            get { return _XMin; }
            set { _XMin = value; }
        }
        public double XMax {
            get { return _XMax; }
            set { _XMax = value; }
        }
        public double YMin {
            get { return _YMin; }
            set { _YMin = value; }
        }
        public double YMax {
            get { return _YMax; }
            set { _YMax = value; }
        }

        /// <summary>
        /// Writes min X, min Y, max X, max Y, the order Parse reads, so the text round-trips.
        /// </summary>
        public override string ToString() {
            return _XMin.ToString(CultureInfo.InvariantCulture) + "," + _YMin.ToString(CultureInfo.InvariantCulture) + "," + _XMax.ToString(CultureInfo.InvariantCulture) + "," + _YMax.ToString(CultureInfo.InvariantCulture);
        }
        public static Envelope Parse(string inputText) {
            Envelope returnValue = null;
            string[] components = inputText.Split(',');
            // Exactly four parts are required; any other count throws, and a non-numeric part
            // returns null.
            if (components.Length != 4) {
                throw new InvalidCastException();
            }
            double xmin;
            double ymin;
            double xmax;
            double ymax;
            if (double.TryParse(components[0], NumberStyles.Float, CultureInfo.InvariantCulture, out xmin) && double.TryParse(components[1], NumberStyles.Float, CultureInfo.InvariantCulture, out ymin) && double.TryParse(components[2], NumberStyles.Float, CultureInfo.InvariantCulture, out xmax) && double.TryParse(components[3], NumberStyles.Float, CultureInfo.InvariantCulture, out ymax)) {
                returnValue = new Envelope(xmin, ymin, xmax, ymax);
            }
            return returnValue;
        }
        public Point CentrePoint() {
            // Midpoint as min plus half the span: X from 2 to 10 gives 2 + 4 = 6, and reversed
            // bounds give the same midpoint. The result never has a Z.
            double x = _XMin + ((_XMax - _XMin) / 2);
            double y = _YMin + ((_YMax - _YMin) / 2);
            return new Point(x, y);
        }
    }
    #endregion
}
