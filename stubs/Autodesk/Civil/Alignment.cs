// Plain stand-in of the CAD host's civil API: the alignment. Its entities (Entities, in travel
// order) give stations, points, directions and station/offset; station equations, superelevation
// and the offset-alignment data are plain lists and properties, so a drawing can set them.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DatabaseServices
{
    [Flags]
    public enum StationTypes { Major = 1, Minor = 2, Entity = 4, Equation = 8, SuperTransition = 16, All = 31 }

    public enum GeometryStationType
    {
        None = 0, MajorStation = 1, MinorStation = 2, StationEquation = 3, MajorCurveStation = 4,
        AlignmentBeginning = 257, AlignmentEnd = 258,
        LineCurve = 259, CurveLine = 260, LineSpiral = 261, SpiralLine = 262, SpiralCurve = 263,
        CurveSpiral = 264, CurveCurve = 265, SpiralSpiral = 266, LineLine = 267,
        CurveReverseCurve = 268, SpiralReverseSpiral = 269,
        /// <summary>Where the tangents around a curve group meet.</summary>
        PI = 270,
        /// <summary>Where two lines meet with no curve between them.</summary>
        LineLinePI = 271
    }

    public enum StationEquationType { Increasing = 0, Decreasing = 1 }
    public enum AlignmentCreationType { Standard = 0, CopyPrimaryBaseline = 1 }
    public enum AlignmentType { Centerline = 0, Offset = 1, CurbReturn = 2, Rail = 3, Miscellaneous = 4 }

    public partial class Station
    {
        public double RawStation { get; internal set; }
        public Point3d Location { get; internal set; }
        public StationTypes StationType { get; internal set; }
        public GeometryStationType GeometryStationType { get; internal set; }
        public override string ToString() => $"{RawStation} {StationType} {GeometryStationType}";
    }

    public partial class StationEquation
    {
        public double RawStationBack { get; set; }
        public double StationAhead { get; set; }
        public StationEquationType EquationType { get; set; }
        /// <summary>The station the back side shows at RawStationBack, after the equations before it.</summary>
        public double StationBack { get; internal set; }
    }

    public partial class StationEquationCollection : List<StationEquation>
    {
        /// <summary>Sorts by raw back station and works out each back station from the one before.</summary>
        internal StationEquationCollection Update()
        {
            Sort((a, b) => a.RawStationBack.CompareTo(b.RawStationBack));
            StationEquation before = null;
            foreach (var eq in this)
            {
                eq.StationBack = before == null ? eq.RawStationBack : eq.RawStationBack + before.StationAhead - before.RawStationBack;
                before = eq;
            }
            return this;
        }
        public StationEquation Add(double rawStationBack, double stationAhead, StationEquationType type)
        {
            var eq = new StationEquation { RawStationBack = rawStationBack, StationAhead = stationAhead, EquationType = type };
            Add(eq);
            Update();
            return eq;
        }
    }

    public partial class Alignment : Entity
    {
        private List<AlignmentEntity> _entities = new List<AlignmentEntity>();
        private StationEquationCollection _equations = new StationEquationCollection();

        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public AlignmentType AlignmentType { get; set; }
        public double StartingStation { get; set; }
        public double StationIndexIncrement { get; set; } = 100;

        /// <summary>The entities in travel order; each one starts where the one before ends unless it sets StartPoint.</summary>
        public List<AlignmentEntity> Entities { get { Lay(); return _entities; } set => _entities = value; }
        public StationEquationCollection StationEquations => _equations.Update();
        /// <summary>The same equations as a plain list, as the drawing holds them.</summary>
        public List<StationEquation> Equations => _equations;
        public List<SuperelevationCurve> SuperelevationCurves { get; set; } = new List<SuperelevationCurve>();

        public double Length { get { Lay(); return _entities.Sum(e => e.Length); } }
        public double EndingStation => StartingStation + Length;

        /// <summary>Works out where each entity lies and at which station it starts.</summary>
        private void Lay()
        {
            Pose? pose = null;
            double station = StartingStation;
            int id = 1;
            foreach (var e in _entities)
            {
                if (e.EntityId == 0) e.EntityId = id;
                id = Math.Max(id, e.EntityId) + 1;
                pose = e.Layout(pose, station);
                station = e.EndStation;
            }
        }

        internal List<AlignmentEntity> Pieces { get { Lay(); return _entities.SelectMany(e => e.Pieces).ToList(); } }

        private AlignmentEntity PieceAt(double station, double tolerance)
        {
            var pieces = Pieces;
            if (pieces.Count == 0 || station < StartingStation - tolerance - 1e-9 || station > EndingStation + tolerance + 1e-9)
                throw new ArgumentException("Station is outside the alignment.");
            return pieces.FirstOrDefault(p => station <= p.EndStation) ?? pieces.Last();
        }

        public void PointLocation(double station, double offset, ref double easting, ref double northing)
        {
            double bearing = 0;
            PointLocation(station, offset, 0, ref easting, ref northing, ref bearing);
        }
        public void PointLocation(double station, double offset, ref double easting, ref double northing, ref double bearing) =>
            PointLocation(station, offset, 0, ref easting, ref northing, ref bearing);

        /// <summary>The point at a station and offset (positive to the right) and the direction there,
        /// in radians counterclockwise from the X axis.</summary>
        public void PointLocation(double station, double offset, double tolerance, ref double easting, ref double northing, ref double bearing)
        {
            var piece = PieceAt(station, tolerance);
            var pose = piece.At(Math.Min(Math.Max(station - piece.StartStation, 0), piece.Length));
            easting = pose.X + offset * Math.Sin(pose.Dir);
            northing = pose.Y - offset * Math.Cos(pose.Dir);
            bearing = Normalize(pose.Dir);
        }

        internal static double Normalize(double angle)
        {
            angle %= 2 * Math.PI;
            return angle < 0 ? angle + 2 * Math.PI : angle;
        }

        public void StationOffset(double easting, double northing, ref double station, ref double offset) =>
            StationOffset(easting, northing, 0, ref station, ref offset);

        /// <summary>The station of the foot of the perpendicular from the point and the distance to it
        /// (positive to the right); throws when no perpendicular falls on the alignment.</summary>
        public void StationOffset(double easting, double northing, double tolerance, ref double station, ref double offset)
        {
            double Along(AlignmentEntity p, double s)
            {
                var q = p.At(s);
                return (easting - q.X) * Math.Cos(q.Dir) + (northing - q.Y) * Math.Sin(q.Dir);
            }
            double best = double.MaxValue, bestStation = 0, bestOffset = 0;
            void Take(AlignmentEntity p, double s)
            {
                var q = p.At(s);
                double d = Math.Sqrt((easting - q.X) * (easting - q.X) + (northing - q.Y) * (northing - q.Y));
                if (d >= best) return;
                best = d;
                bestStation = p.StartStation + s;
                double cross = Math.Cos(q.Dir) * (northing - q.Y) - Math.Sin(q.Dir) * (easting - q.X);
                bestOffset = cross > 0 ? -d : d;
            }
            double tol = Math.Max(tolerance, 1e-9);
            var pieces = Pieces;
            for (int k = 0; k < pieces.Count; k++)
            {
                var p = pieces[k];
                int n = 64;
                double h = p.Length / n;
                double g0 = Along(p, 0);
                // At the start of the alignment, and at a kink between two pieces, the foot may sit on the joint.
                if (Math.Abs(g0) <= tol || (g0 < 0 && k > 0 && Along(pieces[k - 1], pieces[k - 1].Length) > 0)) Take(p, 0);
                for (int i = 0; i < n; i++)
                {
                    double a = i * h, b = a + h, ga = Along(p, a), gb = Along(p, b);
                    if (ga > 0 && gb <= 0)
                    {
                        for (int j = 0; j < 60; j++)
                        {
                            double m = (a + b) / 2;
                            if (Along(p, m) > 0) a = m; else b = m;
                        }
                        Take(p, (a + b) / 2);
                    }
                }
                if (k == pieces.Count - 1 && Math.Abs(Along(p, p.Length)) <= tol) Take(p, p.Length);
            }
            if (best == double.MaxValue) throw new ArgumentException("The point is not beside the alignment.");
            station = bestStation;
            offset = bestOffset;
        }

        public Station[] GetStationSet(StationTypes stationTypes) => GetStationSet(stationTypes, 100, 20);

        /// <summary>Stations of the kinds asked for, in station order: major and minor stations at the
        /// intervals, the geometry points (start, joints, end, curve midpoints, PIs) and the equations.</summary>
        public Station[] GetStationSet(StationTypes stationTypes, double majorInterval, double minorInterval)
        {
            var list = new List<Station>();
            var pieces = Pieces;
            if (pieces.Count == 0) return list.ToArray();
            Station At(double raw, StationTypes t, GeometryStationType g)
            {
                double e = 0, n = 0, b = 0;
                PointLocation(raw, 0, 1e-6, ref e, ref n, ref b);
                return new Station { RawStation = raw, Location = new Point3d(e, n, 0), StationType = t, GeometryStationType = g };
            }
            if (stationTypes.HasFlag(StationTypes.Major) || stationTypes.HasFlag(StationTypes.Minor))
            {
                foreach (var (interval, type, geo) in new[] { (majorInterval, StationTypes.Major, GeometryStationType.MajorStation), (minorInterval, StationTypes.Minor, GeometryStationType.MinorStation) })
                {
                    if (!stationTypes.HasFlag(type) || interval <= 0) continue;
                    // Ticks fall on round stations as shown, so past an equation they follow the ahead stations.
                    var eqs = StationEquations.Where(q => q.RawStationBack > StartingStation && q.RawStationBack <= EndingStation).ToList();
                    for (int r = 0; r <= eqs.Count; r++)
                    {
                        double rawFrom = r == 0 ? StartingStation : eqs[r - 1].RawStationBack;
                        double rawTo = r == eqs.Count ? EndingStation + 1e-9 : eqs[r].RawStationBack - 1e-9;
                        double shift = r == 0 ? 0 : eqs[r - 1].StationAhead - eqs[r - 1].RawStationBack;
                        for (double s = Math.Ceiling((rawFrom + shift) / interval - 1e-9) * interval; s - shift <= rawTo; s += interval)
                            if (type == StationTypes.Major || Math.Abs(Math.IEEERemainder(s, majorInterval)) > 1e-9)
                                list.Add(At(s - shift, type, geo));
                    }
                }
            }
            if (stationTypes.HasFlag(StationTypes.Entity))
            {
                list.Add(At(StartingStation, StationTypes.Entity, GeometryStationType.AlignmentBeginning));
                for (int i = 1; i < pieces.Count; i++)
                    list.Add(At(pieces[i].StartStation, StationTypes.Entity, JointType(pieces[i - 1], pieces[i])));
                list.Add(At(EndingStation, StationTypes.Entity, GeometryStationType.AlignmentEnd));
                foreach (var arc in pieces.OfType<AlignmentArc>())
                    list.Add(At((arc.StartStation + arc.EndStation) / 2, StationTypes.Entity, GeometryStationType.MajorCurveStation));
                list.AddRange(PIStations());
            }
            if (stationTypes.HasFlag(StationTypes.Equation))
                foreach (var eq in StationEquations.Where(q => q.RawStationBack >= StartingStation && q.RawStationBack <= EndingStation))
                    list.Add(At(eq.RawStationBack, StationTypes.Equation, GeometryStationType.StationEquation));
            return list.OrderBy(s => s.RawStation).ToArray();
        }

        private static int Kind(AlignmentEntity p) => p is AlignmentLine ? 0 : p is AlignmentArc ? 1 : 2;

        private static GeometryStationType JointType(AlignmentEntity a, AlignmentEntity b)
        {
            bool reverse = a.K1 * b.K0 < 0;
            switch (Kind(a) * 3 + Kind(b))
            {
                case 0: return GeometryStationType.LineLine;
                case 1: return GeometryStationType.LineCurve;
                case 2: return GeometryStationType.LineSpiral;
                case 3: return GeometryStationType.CurveLine;
                case 4: return reverse ? GeometryStationType.CurveReverseCurve : GeometryStationType.CurveCurve;
                case 5: return GeometryStationType.CurveSpiral;
                case 6: return GeometryStationType.SpiralLine;
                case 7: return GeometryStationType.SpiralCurve;
                default: return reverse ? GeometryStationType.SpiralReverseSpiral : GeometryStationType.SpiralSpiral;
            }
        }

        /// <summary>One PI per run of curves between lines (located where the tangents meet, at the station
        /// half way through the run), and one at each bend where two lines meet.</summary>
        private IEnumerable<Station> PIStations()
        {
            var pieces = Pieces;
            for (int i = 0; i < pieces.Count; i++)
            {
                if (pieces[i] is AlignmentLine)
                {
                    if (i > 0 && pieces[i - 1] is AlignmentLine && Math.Abs(Math.Sin(pieces[i].Start.Dir - pieces[i - 1].Start.Dir)) > 1e-9)
                        yield return new Station { RawStation = pieces[i].StartStation, Location = new Point3d(pieces[i].Start.X, pieces[i].Start.Y, 0), StationType = StationTypes.Entity, GeometryStationType = GeometryStationType.LineLinePI };
                    continue;
                }
                int j = i;
                while (j + 1 < pieces.Count && !(pieces[j + 1] is AlignmentLine)) j++;
                var pi = AlignmentArc.Intersect(pieces[i].Start, pieces[j].End);
                yield return new Station { RawStation = (pieces[i].StartStation + pieces[j].EndStation) / 2, Location = new Point3d(pi.X, pi.Y, 0), StationType = StationTypes.Entity, GeometryStationType = GeometryStationType.PI };
                i = j;
            }
        }
    }
}
