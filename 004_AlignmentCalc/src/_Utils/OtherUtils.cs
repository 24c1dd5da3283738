/*
 * Static wrappers pass the four coordinates to one shared Helper, a private EachPoint subclass
 * that reaches the inherited direction and length calculations.
 */
namespace AlignmentCalc._Utils
{
    /// <summary>
    /// The direction and length helpers of EachPoint, for callers that are not points themselves.
    /// </summary>
    internal static class OtherUtils
    {
        public static double CalculateDirection(double startPointX, double startPointY, double endPointX, double endPointY)
            => Helper.Instance.Direction(startPointX, startPointY, endPointX, endPointY);

        public static double CalculateLength(double startPointX, double startPointY, double endPointX, double endPointY)
            => Helper.Instance.Length(startPointX, startPointY, endPointX, endPointY);

        private sealed class Helper : EachPoint
        {
            internal static readonly Helper Instance = new();
            /// <summary>
            /// Name lookup searches Helper and its base EachPoint before the enclosing class, so
            /// these calls reach EachPoint's methods rather than the static wrappers.
            /// </summary>
            internal double Direction(double sx, double sy, double ex, double ey) => CalculateDirection(sx, sy, ex, ey);
            internal double Length(double sx, double sy, double ex, double ey) => CalculateLength(sx, sy, ex, ey);
        }
    }
}
