// Plain stand-in of the CAD host's civil API: the profile of an alignment, set by its PVIs
// (station, elevation, and the length of a symmetric parabolic vertical curve at the PVI).
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices
{
    public enum ProfileType { EG = 0, FG = 1, File = 2, CorridorFeature = 3, OffsetProfile = 4, QuickProfile = 5 }
    public enum VerticalCurveType { Crest = 0, Sag = 1 }

    public partial class ProfileVerticalCurve
    {
        public double Length { get; internal set; }
        public double StartStation { get; internal set; }
        public double EndStation { get; internal set; }
        public double GradeIn { get; internal set; }
        public double GradeOut { get; internal set; }
        public VerticalCurveType CurveType => GradeOut < GradeIn ? VerticalCurveType.Crest : VerticalCurveType.Sag;
        /// <summary>Length per percent of grade change.</summary>
        public double K => Length / Math.Abs((GradeOut - GradeIn) * 100);
    }

    public partial class ProfilePVI
    {
        internal Profile Owner;
        public double Station { get; set; }
        public double RawStation => Station;
        public double Elevation { get; set; }
        /// <summary>Length of the symmetric parabolic vertical curve at this PVI; 0 for none.</summary>
        public double CurveLength { get; set; }

        private ProfilePVI Neighbour(int step)
        {
            var pvis = Owner?.SortedPVIs;
            int i = pvis?.IndexOf(this) ?? -1;
            return i < 0 || i + step < 0 || i + step >= pvis.Count ? null : pvis[i + step];
        }
        private static double Grade(ProfilePVI a, ProfilePVI b) =>
            a == null || b == null ? double.NaN : (b.Elevation - a.Elevation) / (b.Station - a.Station);

        public double GradeIn => Grade(Neighbour(-1), this);
        public double GradeOut => Grade(this, Neighbour(1));
        public ProfileVerticalCurve VerticalCurve =>
            CurveLength > 0 && Neighbour(-1) != null && Neighbour(1) != null
                ? new ProfileVerticalCurve { Length = CurveLength, StartStation = Station - CurveLength / 2, EndStation = Station + CurveLength / 2, GradeIn = GradeIn, GradeOut = GradeOut }
                : null;
    }

    public partial class ProfilePVICollection : List<ProfilePVI> { }

    public partial class Profile : Entity
    {
        private ProfilePVICollection _pvis = new ProfilePVICollection();

        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public ProfileType ProfileType { get; set; } = ProfileType.FG;
        public ObjectId AlignmentId { get; set; }

        /// <summary>The PVIs; each knows its neighbours once read through here.</summary>
        public ProfilePVICollection PVIs
        {
            get { foreach (var p in _pvis) p.Owner = this; return _pvis; }
        }
        /// <summary>The same PVIs as a plain list, as the drawing holds them.</summary>
        public List<ProfilePVI> PVIData => PVIs;
        internal List<ProfilePVI> SortedPVIs => PVIs.OrderBy(p => p.Station).ToList();

        public double StartingStation => SortedPVIs.FirstOrDefault()?.Station ?? 0;
        public double EndingStation => SortedPVIs.LastOrDefault()?.Station ?? 0;
        public double Length => EndingStation - StartingStation;

        /// <summary>The elevation on the grades, with parabolic vertical curves at the PVIs;
        /// throws outside the profile.</summary>
        public double ElevationAt(double station)
        {
            var pvis = SortedPVIs;
            if (pvis.Count == 0 || station < StartingStation - 1e-9 || station > EndingStation + 1e-9)
                throw new ArgumentOutOfRangeException(nameof(station), "Station is outside the profile.");
            foreach (var pvi in pvis)
            {
                var vc = pvi.VerticalCurve;
                if (vc != null && station >= vc.StartStation && station <= vc.EndStation)
                {
                    double x = station - vc.StartStation;
                    return pvi.Elevation - vc.GradeIn * vc.Length / 2 + vc.GradeIn * x + (vc.GradeOut - vc.GradeIn) / (2 * vc.Length) * x * x;
                }
            }
            var before = pvis.Last(p => p.Station <= station + 1e-9);
            var after = pvis.FirstOrDefault(p => p.Station > station + 1e-9) ?? before;
            return after == before ? before.Elevation : before.Elevation + before.GradeOut * (station - before.Station);
        }
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public partial class Alignment
    {
        /// <summary>The profiles of the drawing that name this alignment.</summary>
        public ObjectIdCollection GetProfileIds() =>
            new ObjectIdCollection((Database?.Objects.OfType<Profile>() ?? Enumerable.Empty<Profile>())
                .Where(p => p.AlignmentId == ObjectId).Select(p => p.ObjectId).ToArray());
    }
}
