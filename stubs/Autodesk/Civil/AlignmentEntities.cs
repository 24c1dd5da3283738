// Plain stand-in of the CAD host's civil API: the entities an alignment is made of (lines, arcs,
// clothoid spirals and their compound groups), with real geometry. Each entity is set from plain
// data (points, radius, spiral A); what is not set follows on from the entity before it.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DatabaseServices
{
    public enum AlignmentEntityType
    {
        Line = 257, Arc, Spiral, SpiralCurveSpiral, SpiralLineSpiral, SpiralLine, LineSpiral,
        SpiralCurve, CurveSpiral, SpiralSpiralCurveSpiralSpiral, SpiralSpiralCurve, CurveSpiralSpiral,
        SpiralSpiral, MultipleSegments
    }

    public enum SpiralDirectionType { DirectionLeft = 0, DirectionRight = 1 }
    public enum SpiralType { Clothoid = 0 }

    /// <summary>A point on the path: position and direction (radians, counterclockwise from +X).</summary>
    internal struct Pose
    {
        public double X, Y, Dir;
        public Pose(double x, double y, double dir) { X = x; Y = y; Dir = dir; }
        public Point2d Point => new Point2d(X, Y);
    }

    /// <summary>Any piece of an alignment: a start pose, a length and a curvature that changes linearly.</summary>
    public abstract partial class AlignmentEntity
    {
        internal Pose Start;
        internal double K0, K1, Len;
        internal double StationAtStart;
        private Point2d? _start;

        public int EntityId { get; set; }
        public abstract AlignmentEntityType EntityType { get; }

        /// <summary>Set to place the entity; when left unset it starts where the entity before ends.</summary>
        public Point2d StartPoint { get => _start ?? Start.Point; set => _start = value; }
        internal bool HasStartPoint => _start.HasValue;

        public double StartStation => StationAtStart;
        public double EndStation => StationAtStart + Len;
        public double Length => Len;
        public virtual Point2d EndPoint { get => End.Point; set { } }

        internal virtual Pose End => At(Len);

        /// <summary>The pose at distance s from the entity start (clothoid by numeric integration).</summary>
        internal Pose At(double s)
        {
            double k1 = Len > 0 ? (K1 - K0) / Len : 0;
            double dir = Start.Dir + K0 * s + k1 * s * s / 2;
            if (Math.Abs(k1) < 1e-15)
            {
                if (Math.Abs(K0) < 1e-15)
                    return new Pose(Start.X + s * Math.Cos(Start.Dir), Start.Y + s * Math.Sin(Start.Dir), dir);
                return new Pose(Start.X + (Math.Sin(dir) - Math.Sin(Start.Dir)) / K0,
                    Start.Y - (Math.Cos(dir) - Math.Cos(Start.Dir)) / K0, dir);
            }
            int n = 400;
            double h = s / n, x = 0, y = 0;
            for (int i = 0; i <= n; i++)
            {
                double t = i * h, w = (i == 0 || i == n) ? 1 : (i % 2 == 1 ? 4 : 2);
                double a = Start.Dir + K0 * t + k1 * t * t / 2;
                x += w * Math.Cos(a);
                y += w * Math.Sin(a);
            }
            return new Pose(Start.X + x * h / 3, Start.Y + y * h / 3, dir);
        }

        /// <summary>Lays the entity out after the pose the previous entity ended at; returns the end pose.</summary>
        internal abstract Pose Layout(Pose? before, double station);

        private protected Point2d StartFrom(Pose? before) => _start ?? before?.Point ?? new Point2d(0, 0);

        /// <summary>Sub-entities in travel order; a simple entity is its own only piece.</summary>
        internal virtual IEnumerable<AlignmentEntity> Pieces { get { yield return this; } }

        internal static double Angle(Point2d a, Point2d b) => Math.Atan2(b.Y - a.Y, b.X - a.X);
        internal static double Curvature(double radius, bool left) =>
            double.IsInfinity(radius) || radius == 0 ? 0 : (left ? 1 : -1) / radius;
    }

    /// <summary>A whole entity of the alignment (as opposed to a piece of a compound group).</summary>
    public abstract partial class AlignmentCurve : AlignmentEntity { }

    public partial class AlignmentLine : AlignmentCurve
    {
        private Point2d _end;
        public override AlignmentEntityType EntityType => AlignmentEntityType.Line;
        public override Point2d EndPoint { get => _end; set => _end = value; }
        public double Direction => Start.Dir;

        internal override Pose Layout(Pose? before, double station)
        {
            var s = StartFrom(before);
            Start = new Pose(s.X, s.Y, Angle(s, _end));
            K0 = K1 = 0;
            Len = s.GetDistanceTo(_end);
            StationAtStart = station;
            return End;
        }
    }

    /// <summary>An arc from StartPoint to EndPoint; with no EndPoint it follows on tangentially from the
    /// entity before and turns through Delta (radians).</summary>
    public partial class AlignmentArc : AlignmentCurve
    {
        private Point2d? _end;
        private double _delta;
        public override AlignmentEntityType EntityType => AlignmentEntityType.Arc;
        public override Point2d EndPoint { get => _end ?? End.Point; set => _end = value; }
        public double Radius { get; set; }
        public bool Clockwise { get; set; }
        /// <summary>Set when the arc spans more than 180 degrees.</summary>
        public bool GreaterThan180 { get; set; }
        public double Delta { get => Len / Radius; set => _delta = value; }

        public Point2d CenterPoint
        {
            get
            {
                double side = Clockwise ? -1 : 1;
                return new Point2d(Start.X - side * Radius * Math.Sin(Start.Dir), Start.Y + side * Radius * Math.Cos(Start.Dir));
            }
        }
        public double StartDirection => Start.Dir;
        public double EndDirection => End.Dir;
        public double ChordLength => StartPoint.GetDistanceTo(EndPoint);
        /// <summary>Where the tangents at both ends meet.</summary>
        public Point2d PIPoint => Intersect(Start, End);

        internal override Pose Layout(Pose? before, double station)
        {
            var s = StartFrom(before);
            K0 = K1 = Curvature(Radius, !Clockwise);
            StationAtStart = station;
            if (_end is Point2d e)
            {
                // The centre lies off the chord's midpoint, on the side the arc turns to (the far
                // side for an arc over 180 degrees).
                double c = s.GetDistanceTo(e), h = Math.Sqrt(Math.Max(Radius * Radius - c * c / 4, 0));
                double ux = (e.X - s.X) / c, uy = (e.Y - s.Y) / c;
                double side = (Clockwise ? -1 : 1) * (GreaterThan180 ? -1 : 1);
                double cx = (s.X + e.X) / 2 - uy * h * side, cy = (s.Y + e.Y) / 2 + ux * h * side;
                double a0 = Math.Atan2(s.Y - cy, s.X - cx), a1 = Math.Atan2(e.Y - cy, e.X - cx);
                double sweep = Clockwise ? a0 - a1 : a1 - a0;
                while (sweep < 0) sweep += 2 * Math.PI;
                Start = new Pose(s.X, s.Y, a0 + (Clockwise ? -Math.PI / 2 : Math.PI / 2));
                Len = Radius * sweep;
            }
            else
            {
                Start = new Pose(s.X, s.Y, before?.Dir ?? 0);
                Len = Radius * _delta;
            }
            return End;
        }

        internal static Point2d Intersect(Pose a, Pose b)
        {
            double dx1 = Math.Cos(a.Dir), dy1 = Math.Sin(a.Dir), dx2 = Math.Cos(b.Dir), dy2 = Math.Sin(b.Dir);
            double den = dx1 * dy2 - dy1 * dx2;
            if (Math.Abs(den) < 1e-12) return new Point2d((a.X + b.X) / 2, (a.Y + b.Y) / 2);
            double t = ((b.X - a.X) * dy2 - (b.Y - a.Y) * dx2) / den;
            return new Point2d(a.X + t * dx1, a.Y + t * dy1);
        }
    }

    /// <summary>A clothoid: curvature changes linearly from 1/RadiusIn to 1/RadiusOut (Infinity = straight), A² = R·L.</summary>
    public partial class AlignmentSpiral : AlignmentCurve
    {
        public override AlignmentEntityType EntityType => AlignmentEntityType.Spiral;
        public double A { get; set; }
        public double RadiusIn { get; set; } = double.PositiveInfinity;
        public double RadiusOut { get; set; } = double.PositiveInfinity;
        public SpiralDirectionType Direction { get; set; }
        public SpiralType SpiralDefinition { get; set; }
        /// <summary>Only read when the spiral starts the alignment; otherwise it follows on from the entity before.</summary>
        public double StartDirection { get => Start.Dir; set => _dir = value; }
        private double? _dir;
        public double EndDirection => End.Dir;
        public double K => A;
        /// <summary>Where the tangents at both ends meet.</summary>
        public Point2d SPIPoint => AlignmentArc.Intersect(Start, End);

        internal override Pose Layout(Pose? before, double station)
        {
            bool left = Direction == SpiralDirectionType.DirectionLeft;
            K0 = Curvature(RadiusIn, left);
            K1 = Curvature(RadiusOut, left);
            Len = A * A * Math.Abs(K1 - K0);
            var s = StartFrom(before);
            Start = new Pose(s.X, s.Y, _dir ?? before?.Dir ?? 0);
            StationAtStart = station;
            return End;
        }
    }

    // The pieces of compound groups carry the names the host gives them.
    public partial class AlignmentSubEntityLine : AlignmentLine { }
    public partial class AlignmentSubEntityArc : AlignmentArc { }
    public partial class AlignmentSubEntitySpiral : AlignmentSpiral { }

    /// <summary>A compound group (spiral-curve-spiral and the like) made of the pieces in SubEntities.</summary>
    public abstract partial class AlignmentGroup : AlignmentCurve
    {
        public List<AlignmentEntity> SubEntities { get; set; } = new List<AlignmentEntity>();
        internal override IEnumerable<AlignmentEntity> Pieces => SubEntities;
        public override Point2d EndPoint { get => End.Point; set { } }

        internal override Pose Layout(Pose? before, double station)
        {
            StationAtStart = station;
            if (SubEntities.Count == 0) { Len = 0; return before ?? default; }
            Pose? p = before;
            if (HasStartPoint) p = new Pose(StartPoint.X, StartPoint.Y, before?.Dir ?? 0);
            double st = station;
            foreach (var e in SubEntities)
            {
                p = e.Layout(p, st);
                st = e.EndStation;
            }
            var first = SubEntities.First();
            Start = first.Start;
            Len = st - station;
            return p.Value;
        }
        internal override Pose End => SubEntities.Count == 0 ? Start : SubEntities.Last().End;

        protected T Part<T>(int nth) where T : AlignmentEntity =>
            SubEntities.OfType<T>().ElementAtOrDefault(nth) ?? throw new InvalidOperationException("No such sub-entity.");
        protected AlignmentSubEntitySpiral SpiralBefore(bool arcSide) =>
            (AlignmentSubEntitySpiral)(arcSide
                ? SubEntities.TakeWhile(e => !(e is AlignmentArc)).LastOrDefault(e => e is AlignmentSpiral)
                : SubEntities.SkipWhile(e => !(e is AlignmentArc)).Skip(1).FirstOrDefault(e => e is AlignmentSpiral))
            ?? throw new InvalidOperationException("No such sub-entity.");
    }

    public partial class AlignmentSCS : AlignmentGroup
    {
        public override AlignmentEntityType EntityType =>
            SubEntities.First() is AlignmentArc ? AlignmentEntityType.CurveSpiral
            : SubEntities.Last() is AlignmentArc ? AlignmentEntityType.SpiralCurve
            : AlignmentEntityType.SpiralCurveSpiral;
        public AlignmentSubEntitySpiral SpiralIn => SpiralBefore(true);
        public AlignmentSubEntityArc Arc => Part<AlignmentSubEntityArc>(0);
        public AlignmentSubEntitySpiral SpiralOut => SpiralBefore(false);
    }

    public partial class AlignmentSSCSS : AlignmentGroup
    {
        public override AlignmentEntityType EntityType =>
            SubEntities.First() is AlignmentArc ? AlignmentEntityType.CurveSpiralSpiral
            : SubEntities.Last() is AlignmentArc ? AlignmentEntityType.SpiralSpiralCurve
            : AlignmentEntityType.SpiralSpiralCurveSpiralSpiral;
        private IEnumerable<AlignmentEntity> Before => SubEntities.TakeWhile(e => !(e is AlignmentArc));
        private IEnumerable<AlignmentEntity> After => SubEntities.SkipWhile(e => !(e is AlignmentArc)).Skip(1);
        public AlignmentSubEntitySpiral Spiral1 => Pick(Before, 0);
        public AlignmentSubEntitySpiral Spiral2 => Pick(Before, 1);
        public AlignmentSubEntityArc Arc => Part<AlignmentSubEntityArc>(0);
        public AlignmentSubEntitySpiral Spiral3 => Pick(After, 0);
        public AlignmentSubEntitySpiral Spiral4 => Pick(After, 1);
        private static AlignmentSubEntitySpiral Pick(IEnumerable<AlignmentEntity> side, int nth) =>
            side.OfType<AlignmentSubEntitySpiral>().ElementAtOrDefault(nth) ?? throw new InvalidOperationException("No such sub-entity.");
    }

    public partial class AlignmentSTS : AlignmentGroup
    {
        public override AlignmentEntityType EntityType =>
            !SubEntities.Any(e => e is AlignmentLine) ? AlignmentEntityType.SpiralSpiral
            : SubEntities.First() is AlignmentLine ? AlignmentEntityType.LineSpiral
            : SubEntities.Last() is AlignmentLine ? AlignmentEntityType.SpiralLine
            : AlignmentEntityType.SpiralLineSpiral;
        public AlignmentSubEntitySpiral SpiralIn =>
            SubEntities.First() as AlignmentSubEntitySpiral ?? throw new InvalidOperationException("No such sub-entity.");
        public AlignmentSubEntityLine Tangent => Part<AlignmentSubEntityLine>(0);
        public AlignmentSubEntitySpiral SpiralOut =>
            SubEntities.Count > 1 && SubEntities.Last() is AlignmentSubEntitySpiral s ? s : throw new InvalidOperationException("No such sub-entity.");
    }
}
