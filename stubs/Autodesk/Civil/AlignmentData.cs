// Plain stand-in of the CAD host's civil API: superelevation curves with their critical stations
// and cross slopes, and the offset-alignment data (parent, nominal offset, widening regions).
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil
{
    public enum SuperelevationCrossSegmentType
    {
        LeftOutLane = 1, LeftInLane = 2, LeftInShoulder = 3, LeftOutShoulder = 4,
        RightOutLane = 257, RightInLane = 258, RightInShoulder = 259, RightOutShoulder = 260
    }

    public enum TransitionType { NoTransition = 0, Linear = 1, Length = 2, Curve = 3 }
}

namespace Autodesk.Civil.DatabaseServices
{
    public enum SuperelevationCriticalStationType
    {
        Manual = 0, BeginAlignment = 1, EndAlignment = 2, BeginNormalCrown = 3, EndNormalCrown = 4,
        LevelCrown = 5, ReverseCrown = 6, BeginFullSuper = 7, EndFullSuper = 8
    }

    public partial class SuperelevationCrossSlope
    {
        public Autodesk.Civil.SuperelevationCrossSegmentType SegmentType { get; set; }
        /// <summary>As a ratio: -0.02 is 2 % falling away from the centreline.</summary>
        public double Slope { get; set; }
    }

    public partial class SuperelevationCriticalStation
    {
        public double Station { get; set; }
        public SuperelevationCriticalStationType StationType { get; set; }
        public List<SuperelevationCrossSlope> Slopes { get; set; } = new List<SuperelevationCrossSlope>();

        /// <summary>The slope of the segment; throws when the station has none for it.</summary>
        public double GetSlope(Autodesk.Civil.SuperelevationCrossSegmentType segmentType) =>
            Slopes.FirstOrDefault(s => s.SegmentType == segmentType)?.Slope
                ?? throw new InvalidOperationException($"No {segmentType} slope at station {Station}.");
        public void SetSlope(Autodesk.Civil.SuperelevationCrossSegmentType segmentType, double slope)
        {
            Slopes.RemoveAll(s => s.SegmentType == segmentType);
            Slopes.Add(new SuperelevationCrossSlope { SegmentType = segmentType, Slope = slope });
        }
    }

    public partial class SuperelevationCurve
    {
        public string Name { get; set; } = "";
        public double StartStation => CriticalStations.Count == 0 ? 0 : CriticalStations.Min(s => s.Station);
        public double EndStation => CriticalStations.Count == 0 ? 0 : CriticalStations.Max(s => s.Station);
        public List<SuperelevationCriticalStation> CriticalStations { get; set; } = new List<SuperelevationCriticalStation>();
    }

    /// <summary>A stretch of an offset alignment with its own offset from the parent.</summary>
    public partial class AlignmentRegion
    {
        public double StartStation { get; set; }
        public double EndStation { get; set; }
        public double Offset { get; set; }
    }

    public partial class AlignmentRegionCollection : List<AlignmentRegion> { }

    /// <summary>A view of an offset alignment's data, which the alignment itself keeps.</summary>
    public partial class OffsetAlignmentInfo
    {
        private readonly Alignment _align;
        internal OffsetAlignmentInfo(Alignment align) { _align = align; }
        public ObjectId ParentAlignmentId { get => _align.OffsetParentId; set => _align.OffsetParentId = value; }
        public double NominalOffset { get => _align.OffsetNominal; set => _align.OffsetNominal = value; }
        public AlignmentRegionCollection Regions => _align.OffsetRegionCollection;
    }

    public partial class Alignment
    {
        /// <summary>Set on an offset alignment: the alignment it follows.</summary>
        public ObjectId OffsetParentId { get; set; }
        public double OffsetNominal { get; set; }
        internal readonly AlignmentRegionCollection OffsetRegionCollection = new AlignmentRegionCollection();
        /// <summary>The regions of an offset alignment as a plain list, as the drawing holds them.</summary>
        public List<AlignmentRegion> OffsetRegions => OffsetRegionCollection;
        public AlignmentCreationType CreationMode { get; set; } = AlignmentCreationType.Standard;

        public bool IsOffsetAlignment => !OffsetParentId.IsNull;
        /// <summary>Null unless this is an offset alignment.</summary>
        public OffsetAlignmentInfo OffsetAlignmentInfo => IsOffsetAlignment ? new OffsetAlignmentInfo(this) : null;
    }
}
