/*
 * Holds a named point with X, Y and Z coordinates. The string-array constructor parses the
 * coordinates with the invariant culture.
 */
using System;
using System.Globalization;
using System.Linq;

namespace LandXmlInEx.Models
{
    public class PI
    {
        public double X;
        public double Y;
        public double Z;
        public string Name;
        public int PointNumber;

        public PI()
        {

        }

        public PI(string[] xyz, string name)
        {
            // The first array entry goes to Y and the second to X, so ["100.5", "20"] gives X =
            // 20, Y = 100.5 and Z = 0. Fewer than two entries throw IndexOutOfRangeException. More
            // than three match neither branch and leave all coordinates at 0.
            if (xyz.Count() <= 2)
            {
                X = Convert.ToDouble(xyz[1], CultureInfo.InvariantCulture);
                Y = Convert.ToDouble(xyz[0], CultureInfo.InvariantCulture);
                Z = 0;
            }
            else if (xyz.Count() == 3)
            {
                X = Convert.ToDouble(xyz[1], CultureInfo.InvariantCulture);
                Y = Convert.ToDouble(xyz[0], CultureInfo.InvariantCulture);
                Z = Convert.ToDouble(xyz[2], CultureInfo.InvariantCulture);
            }

            // A null or empty name becomes "default". Neither constructor sets PointNumber.
            if (!string.IsNullOrEmpty(name))
            {
                Name = name;
            }
            else
            {
                Name = "default";
            }

        }
    }
}
