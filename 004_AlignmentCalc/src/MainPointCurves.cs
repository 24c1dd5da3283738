using Autodesk.Civil.DatabaseServices;

namespace AlignmentCalc
{
    class MainPointArc : MainPoint
    {
        public MainPointArc(dynamic alignArc, int index, double stationIndexIncrement, StationEquationCollection stationEquationCol)
        {
            // As for lines, 0 is the start point and -1 the end point; any other arc start is a BC.
            name = (index == 0) ? "BP"
                        : (index == -1) ? "EP"
                        : $"BC{index}";

            accumStation = (index == -1) ? alignArc.EndStation : alignArc.StartStation;
            station = FormatStation(accumStation, stationIndexIncrement, stationEquationCol);
            pointX = (index == -1) ? alignArc.EndPoint.Y : alignArc.StartPoint.Y;
            pointY = (index == -1) ? alignArc.EndPoint.X : alignArc.StartPoint.X;

            if (index != -1)
            {
                length = alignArc.Length;
                radiusIn = alignArc.Radius;
                radiusOut = alignArc.Radius;
            }
        }
    }

    class MainPointSpiral : MainPoint
    {
        /// <summary>
        /// A spiral leaving the straight (infinite radius in) starts at KA{n}-1 of pair n, any other
        /// at KE{n}-2 (the end of the curve), so the spirals of one pair share their number.
        /// </summary>
        public MainPointSpiral(dynamic alignSpiral, int spiralIndex, double stationIndexIncrement, StationEquationCollection stationEquationCol)
        {
            name = (spiralIndex == 0) ? "BP"
                        : (spiralIndex == -1) ? "EP"
                        : IsEntering(alignSpiral) ? $"KA{spiralIndex}-1" : $"KE{spiralIndex}-2";

            accumStation = (spiralIndex == -1) ? alignSpiral.EndStation : alignSpiral.StartStation;
            station = FormatStation(accumStation, stationIndexIncrement, stationEquationCol);
            pointX = (spiralIndex == -1) ? alignSpiral.EndPoint.Y : alignSpiral.StartPoint.Y;
            pointY = (spiralIndex == -1) ? alignSpiral.EndPoint.X : alignSpiral.StartPoint.X;

            if (spiralIndex != -1)
            {
                length = alignSpiral.Length;
                radiusIn = Radius(alignSpiral.RadiusIn);
                radiusOut = Radius(alignSpiral.RadiusOut);
                aValue = alignSpiral.A;
            }
        }

        private static bool IsEntering(dynamic alignSpiral) => Radius(alignSpiral.RadiusIn) == null;

        // An infinite (or zero) radius is the straight side and leaves the cell empty.
        private static double? Radius(double radius) => double.IsInfinity(radius) || radius == 0 ? null : radius;

        public static int GetSpiralIndexBeforeAdd(dynamic alignSpiral, int spiralIndex) => spiralIndex;

        /// <summary>The pair number moves on after the spiral that closes a curve.</summary>
        public static int GetSpiralIndexAfterAdd(dynamic alignSpiral, int spiralIndex)
            => IsEntering(alignSpiral) ? spiralIndex : spiralIndex + 1;
    }
}
