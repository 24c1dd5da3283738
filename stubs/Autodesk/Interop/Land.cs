// Plain stand-in of the CAD host's civil COM API (land): thin views over the civil .NET stand-in objects of
// the drawing, so the COM and the .NET view of one drawing agree. Alignments, their entities, station
// equations and station label sets; profiles; profile views with their style, band set and band styles;
// the drawing settings.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Net = Autodesk.Civil.DatabaseServices;

namespace Autodesk.AECC.Interop.Land
{
    public enum AeccDisplayOrientation { aeccDisplayOrientationPlan = 0, aeccDisplayOrientationModel = 1, aeccDisplayOrientationProfile = 2, aeccDisplayOrientationSection = 3 }
    public enum AeccBandStyleType { aeccBandStyleTypeText = 0, aeccBandStyleTypeGraph = 1, aeccBandStyleTypeHorizontalGeometry = 2, aeccBandStyleTypeFeature = 3, aeccBandProfile = 4 }
    public enum AeccLabelSetType { aeccMajorStationLabels = 0, aeccLabelSetTypeMajorStation = 0, aeccMinorStationLabels = 1, aeccLabelSetTypeMinorStation = 1 }
    public enum AeccProfileType { aeccExistingGround = 0, aeccProfileEG = 0, aeccFinishedGround = 1, aeccProfileFG = 1, aeccProfileFile = 2, aeccProfileCorridorFeature = 3, aeccProfileOffset = 4, aeccProfileQuick = 5 }
    public enum AeccStationEquationType { aeccStationEquationIncreasing = 0, aeccStationEquationAhead = 0, aeccStationEquationDecreasing = 1 }
    public enum AeccAlignmentEntityType { aeccTangent = 1, aeccArc = 2, aeccSpiral = 3, aeccSpiralCurveSpiralGroup = 4, aeccOtherGroup = 5 }
    public enum AeccAlignmentSpiralDirectionType { aeccAlignmentSpiralDirectionLeft = 0, aeccDirectionLeft = 0, aeccAlignmentSpiralDirectionRight = 1, aeccDirectionRight = 1 }

    // ---- alignments ----

    public interface IAeccAlignment
    {
        string Handle { get; }
        string Name { get; }
        double StartingStation { get; }
        double EndingStation { get; }
        IAeccStationEquations StationEquations { get; }
        AeccAlignmentEntities Entities { get; }
        AeccAlignmentLabelSet LabelSet { get; }
        AeccProfiles Profiles { get; }
        AeccProfileViews ProfileViews { get; }
    }

    public partial class AeccAlignment : IAeccAlignment
    {
        internal Alignment Alignment;
        public string Handle => Alignment.Handle.ToString();
        public string Name => Alignment.Name;
        public double StartingStation => Alignment.StartingStation;
        public double EndingStation => Alignment.EndingStation;
        public IAeccStationEquations StationEquations => new AeccStationEquations(Alignment.StationEquations);
        public AeccAlignmentEntities Entities => new AeccAlignmentEntities(Alignment.Entities);
        public AeccAlignmentLabelSet LabelSet => new AeccAlignmentLabelSet(Alignment.StationLabelSets);
        public AeccProfiles Profiles => new AeccProfiles(Alignment.Database.Objects.OfType<Profile>().Where(p => p.AlignmentId == Alignment.ObjectId));
        public AeccProfileViews ProfileViews => new AeccProfileViews(Alignment.Database.Objects.OfType<ProfileView>().Where(v => v.AlignmentId == Alignment.ObjectId));
    }

    public partial class AeccAlignmentClass : AeccAlignment
    {
        public AeccAlignmentClass() { }
        internal AeccAlignmentClass(Alignment alignment) { Alignment = alignment; }
    }

    /// <summary>A list of COM views, counted, indexed from 0 and enumerated.</summary>
    public partial class AeccCollection<T> : IEnumerable
    {
        protected readonly List<T> items;
        internal AeccCollection(IEnumerable<T> items) { this.items = items.ToList(); }
        public int Count => items.Count;
        public T Item(int index) => items[index];
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public partial class AeccAlignments : AeccCollection<AeccAlignment>
    {
        internal AeccAlignments(IEnumerable<Alignment> alignments) : base(alignments.Select(a => (AeccAlignment)new AeccAlignmentClass(a))) { }
    }

    public partial class AeccAlignmentsSiteless : AeccAlignments
    {
        internal AeccAlignmentsSiteless(IEnumerable<Alignment> alignments) : base(alignments) { }
    }

    /// <summary>A site; the stand-in drawing keeps every alignment siteless, so a site holds none.</summary>
    public partial class AeccSite
    {
        public AeccAlignments Alignments => new AeccAlignments(Enumerable.Empty<Alignment>());
    }

    public partial class AeccSiteClass : AeccSite { }

    public partial class AeccSites : AeccCollection<AeccSite>
    {
        /// <summary>
        /// The site collection is always empty in this stub. The host's site collection lists the
        /// drawing's sites, but here alignments can be reached only through AlignmentsSiteless.
        /// </summary>
        internal AeccSites() : base(Enumerable.Empty<AeccSite>()) { }
    }

    public interface IAeccStationEquations
    {
        int Count { get; }
        AeccStationEquation Item(int index);
    }

    public partial class AeccStationEquations : AeccCollection<AeccStationEquation>, IAeccStationEquations
    {
        internal AeccStationEquations(IEnumerable<StationEquation> equations) : base(equations.Select(e => new AeccStationEquation(e))) { }
    }

    public partial class AeccStationEquation
    {
        private readonly StationEquation eq;
        internal AeccStationEquation(StationEquation eq) { this.eq = eq; }
        public AeccStationEquationType Type => (AeccStationEquationType)(int)eq.EquationType;
        public double RawStationBack => eq.RawStationBack;
        public double StationBack => eq.StationBack;
        public double StationAhead => eq.StationAhead;
    }

    // ---- alignment entities ----

    public interface IAeccAlignmentEntity
    {
        AeccAlignmentEntityType Type { get; }
        double StartingStation { get; }
        double EndingStation { get; }
        double Length { get; }
        /// <summary>Id of the entity before (0: none).</summary>
        int EntityBefore { get; }
        /// <summary>Id of the entity after (0: none).</summary>
        int EntityAfter { get; }
    }

    public interface IAeccAlignmentTangent : IAeccAlignmentEntity { }

    public interface IAeccAlignmentArc : IAeccAlignmentEntity
    {
        double Radius { get; }
        bool Clockwise { get; }
        double DeflectedAngle { get; }
        double ExternalTangent { get; }
        double ExternalSecant { get; }
    }

    public interface IAeccAlignmentSpiral : IAeccAlignmentEntity
    {
        double A { get; }
        double RadiusIn { get; }
        double RadiusOut { get; }
        AeccAlignmentSpiralDirectionType Direction { get; }
    }

    public interface IAeccAlignmentSCSGroup : IAeccAlignmentEntity
    {
        IAeccAlignmentSpiral SpiralIn { get; }
        IAeccAlignmentArc Arc { get; }
        IAeccAlignmentSpiral SpiralOut { get; }
    }

    /// <summary>View of one entity (or one piece of a group, which shares the group's neighbours).</summary>
    public partial class AeccAlignmentEntity : IAeccAlignmentTangent, IAeccAlignmentArc, IAeccAlignmentSpiral, IAeccAlignmentSCSGroup
    {
        private readonly Net.AlignmentEntity ent;
        internal AeccAlignmentEntity(Net.AlignmentEntity ent, int before, int after) { this.ent = ent; EntityBefore = before; EntityAfter = after; }
        public AeccAlignmentEntityType Type =>
            ent is AlignmentLine ? AeccAlignmentEntityType.aeccTangent
            : ent is AlignmentArc ? AeccAlignmentEntityType.aeccArc
            : ent is Net.AlignmentSpiral ? AeccAlignmentEntityType.aeccSpiral
            : ent.EntityType == AlignmentEntityType.SpiralCurveSpiral ? AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup
            : AeccAlignmentEntityType.aeccOtherGroup;
        public double StartingStation => ent.StartStation;
        public double EndingStation => ent.EndStation;
        public double Length => ent.Length;
        public int EntityBefore { get; }
        public int EntityAfter { get; }
        /// <summary>
        /// A single view class implements every entity interface, so casting any entity, tangents
        /// included, to IAeccAlignmentArc or IAeccAlignmentSpiral succeeds here. The host's COM
        /// objects refuse a cast to the wrong kind. In this stub, reading arc or spiral members of
        /// another kind of entity fails only at this inner cast, with an InvalidCastException, so
        /// callers have to go by Type.
        /// </summary>
        private AlignmentArc arc => (AlignmentArc)ent;
        public double Radius => arc.Radius;
        public bool Clockwise => arc.Clockwise;
        public double DeflectedAngle => arc.Delta;
        public double ExternalTangent => arc.Radius * Math.Tan(arc.Delta / 2);
        public double ExternalSecant => arc.Radius * (1 / Math.Cos(arc.Delta / 2) - 1);
        private Net.AlignmentSpiral spiral => (Net.AlignmentSpiral)ent;
        public double A => spiral.A;
        public double RadiusIn => spiral.RadiusIn;
        public double RadiusOut => spiral.RadiusOut;
        public AeccAlignmentSpiralDirectionType Direction => (AeccAlignmentSpiralDirectionType)(int)spiral.Direction;
        private AeccAlignmentEntity Piece(Net.AlignmentEntity piece) => new AeccAlignmentEntity(piece, EntityBefore, EntityAfter);
        public IAeccAlignmentSpiral SpiralIn => Piece(((AlignmentSCS)ent).SpiralIn);
        public IAeccAlignmentArc Arc => Piece(((AlignmentSCS)ent).Arc);
        public IAeccAlignmentSpiral SpiralOut => Piece(((AlignmentSCS)ent).SpiralOut);
    }

    public interface IAeccAlignmentEntities
    {
        int Count { get; }
        IAeccAlignmentEntity Item(int index);
        IAeccAlignmentEntity EntityAtId(int id);
    }

    public partial class AeccAlignmentEntities : IAeccAlignmentEntities
    {
        private readonly List<Net.AlignmentEntity> ents;
        internal AeccAlignmentEntities(List<Net.AlignmentEntity> ents) { this.ents = ents; }
        public int Count => ents.Count;
        public IAeccAlignmentEntity Item(int index) =>
            new AeccAlignmentEntity(ents[index], index > 0 ? ents[index - 1].EntityId : 0, index + 1 < ents.Count ? ents[index + 1].EntityId : 0);
        public IAeccAlignmentEntity EntityAtId(int id)
        {
            int i = ents.FindIndex(e => e.EntityId == id);
            return i < 0 ? null : Item(i);
        }
    }

    // ---- station label sets ----

    public interface IAeccAlignmentLabelSet
    {
        AeccLabelMajorStationSet MajorStationLabelSet { get; }
        AeccLabelMinorStationSet MinorStationLabelSet { get; }
    }

    public partial class AeccAlignmentLabelSet : IAeccAlignmentLabelSet
    {
        private readonly List<StationLabelSet> sets;
        internal AeccAlignmentLabelSet(List<StationLabelSet> sets) { this.sets = sets; }
        public AeccLabelMajorStationSet MajorStationLabelSet => new AeccLabelMajorStationSet(sets.Where(s => s.Major));
        public AeccLabelMinorStationSet MinorStationLabelSet => new AeccLabelMinorStationSet(sets.Where(s => !s.Major));
    }

    public interface IAeccLabelMajorStationSet
    {
        int Count { get; }
        IAeccLabelMajorStationSetItem Item(int index);
    }

    public interface IAeccLabelMinorStationSet
    {
        int Count { get; }
        IAeccLabelMinorStationSetItem Item(int index);
    }

    public interface IAeccLabelMajorStationSetItem
    {
        AeccLabelSetType Type { get; }
        double Increment { get; }
        AeccLabelStyle Style { get; }
    }

    public interface IAeccLabelMinorStationSetItem : IAeccLabelMajorStationSetItem { }

    public partial class AeccLabelStationSetItem : IAeccLabelMinorStationSetItem
    {
        private readonly StationLabelSet set;
        internal AeccLabelStationSetItem(StationLabelSet set) { this.set = set; }
        public AeccLabelSetType Type => set.Major ? AeccLabelSetType.aeccMajorStationLabels : AeccLabelSetType.aeccMinorStationLabels;
        public double Increment => set.Increment;
        /// <summary>
        /// The style's one text component takes the set's Contents, with a fixed height of 0 and a
        /// fixed color value of 256. The host instead reads its text components from the named
        /// label style.
        /// </summary>
        public AeccLabelStyle Style => new AeccLabelStyle(set.StyleName, new AeccLabelStyleTextComponent(set.Contents, 0, 256));
    }

    public partial class AeccLabelMajorStationSet : IAeccLabelMajorStationSet
    {
        private readonly List<StationLabelSet> sets;
        internal AeccLabelMajorStationSet(IEnumerable<StationLabelSet> sets) { this.sets = sets.ToList(); }
        public int Count => sets.Count;
        public IAeccLabelMajorStationSetItem Item(int index) => new AeccLabelStationSetItem(sets[index]);
    }

    public partial class AeccLabelMinorStationSet : IAeccLabelMinorStationSet
    {
        private readonly List<StationLabelSet> sets;
        internal AeccLabelMinorStationSet(IEnumerable<StationLabelSet> sets) { this.sets = sets.ToList(); }
        public int Count => sets.Count;
        public IAeccLabelMinorStationSetItem Item(int index) => new AeccLabelStationSetItem(sets[index]);
    }

    /// <summary>A label style: its name and its text components.</summary>
    public partial class AeccLabelStyle
    {
        internal AeccLabelStyle(string name, params AeccLabelStyleTextComponent[] components) { Name = name; TextComponents = new AeccLabelStyleTextComponents(components); }
        public string Name { get; }
        public AeccLabelStyleTextComponents TextComponents { get; }
    }

    public interface IAeccLabelStyleTextComponents
    {
        int Count { get; }
        IAeccLabelStyleTextComponent this[int index] { get; }
    }

    public partial class AeccLabelStyleTextComponents : IAeccLabelStyleTextComponents
    {
        private readonly AeccLabelStyleTextComponent[] items;
        internal AeccLabelStyleTextComponents(AeccLabelStyleTextComponent[] items) { this.items = items; }
        public int Count => items.Length;
        public IAeccLabelStyleTextComponent this[int index] => items[index];
    }

    public interface IAeccLabelStyleTextComponent
    {
        AeccPropertyString Contents { get; }
        IAeccPropertyDouble Height { get; }
        IAeccPropertyColor Color { get; }
    }

    public partial class AeccLabelStyleTextComponent : IAeccLabelStyleTextComponent
    {
        internal AeccLabelStyleTextComponent(string contents, double height, int color)
        {
            Contents = new AeccPropertyString { Value = contents };
            Height = new AeccPropertyDouble { Value = height };
            Color = new AeccPropertyColor { Value = color };
        }
        public AeccPropertyString Contents { get; }
        public IAeccPropertyDouble Height { get; }
        public IAeccPropertyColor Color { get; }
    }

    public partial class AeccPropertyString { public string Value { get; set; } }
    public interface IAeccPropertyDouble { double Value { get; set; } }
    public partial class AeccPropertyDouble : IAeccPropertyDouble { public double Value { get; set; } }
    public interface IAeccPropertyColor { int Value { get; set; } }
    public partial class AeccPropertyColor : IAeccPropertyColor { public int Value { get; set; } }

    // ---- profile label sets (read by the add-in; the stand-in profiles keep none) ----

    public interface IAeccLabelSetItem { AeccLabelStyle Style { get; } }
    public interface IAeccLabelSet
    {
        int Count { get; }
        IAeccLabelSetItem Item(int index);
    }
    public interface AeccProfileLabelSet
    {
        IAeccLabelSet CrestCurvesLabelSet { get; }
        IAeccLabelSet SagCurvesLabelSet { get; }
    }
    public interface IAeccProfileOverride { AeccProfileLabelSet LabelSet { get; } }

    // ---- profiles ----

    public interface IAeccProfile
    {
        string Handle { get; }
        string Name { get; }
        AeccProfileType Type { get; }
        double StartingStation { get; }
        double EndingStation { get; }
        double ElevationAt(double Station);
        AeccProfilePVIs PVIs { get; }
    }

    public partial class AeccProfile : IAeccProfile
    {
        internal AeccProfile(Profile profile) { Profile = profile; }
        internal Profile Profile { get; }
        public string Handle => Profile.Handle.ToString();
        public string Name => Profile.Name;
        public AeccProfileType Type => (AeccProfileType)(int)Profile.ProfileType;
        public double StartingStation => Profile.StartingStation;
        public double EndingStation => Profile.EndingStation;
        public double ElevationAt(double Station) => Profile.ElevationAt(Station);
        public AeccProfilePVIs PVIs => new AeccProfilePVIs(Profile.PVIs.OrderBy(p => p.Station));
    }

    public interface IAeccProfiles
    {
        int Count { get; }
        AeccProfile Item(int index);
    }

    public partial class AeccProfiles : AeccCollection<AeccProfile>, IAeccProfiles
    {
        internal AeccProfiles(IEnumerable<Profile> profiles) : base(profiles.Select(p => new AeccProfile(p))) { }
    }

    public interface IAeccProfilePVI
    {
        double Station { get; }
        double Elevation { get; }
    }

    public partial class AeccProfilePVI : IAeccProfilePVI
    {
        private readonly ProfilePVI pvi;
        internal AeccProfilePVI(ProfilePVI pvi) { this.pvi = pvi; }
        public double Station => pvi.Station;
        public double Elevation => pvi.Elevation;
    }

    public interface IAeccProfilePVIs
    {
        int Count { get; }
        IAeccProfilePVI Item(int index);
    }

    public partial class AeccProfilePVIs : IAeccProfilePVIs
    {
        private readonly List<ProfilePVI> pvis;
        internal AeccProfilePVIs(IEnumerable<ProfilePVI> pvis) { this.pvis = pvis.ToList(); }
        public int Count => pvis.Count;
        public IAeccProfilePVI Item(int index) => new AeccProfilePVI(pvis[index]);
    }

    // ---- profile views, their style and bands ----

    public interface IAeccProfileView
    {
        string Handle { get; }
        AeccAlignment Parent { get; }
        double StationStart { get; }
        double StationEnd { get; }
        double ElevationMin { get; }
        double ElevationMax { get; }
        double VerticalScale { get; }
        AeccProfileViewStyle Style { get; }
        AeccProfileViewBandSet BandSet { get; }
        void FindXYAtStationAndElevation(double Station, double Elevation, out double X, out double Y, out object pVOLine);
        void Update();
    }

    public partial class AeccProfileView : IAeccProfileView
    {
        internal AeccProfileView(ProfileView view) { View = view; }
        internal ProfileView View { get; }
        private T Get<T>(ObjectId id) where T : DBObject => id.IsNull ? null : (T)id.GetObject(OpenMode.ForRead);
        public string Handle => View.Handle.ToString();
        public AeccAlignment Parent => new AeccAlignmentClass(Get<Alignment>(View.AlignmentId));
        public double StationStart => View.StationStart;
        public double StationEnd => View.StationEnd;
        public double ElevationMin => View.ElevationMin;
        public double ElevationMax => View.ElevationMax;
        public double VerticalScale => View.VerticalScale;
        public AeccProfileViewStyle Style => new AeccProfileViewStyle(Get<ProfileViewStyle>(View.StyleId));
        public AeccProfileViewBandSet BandSet => new AeccProfileViewBandSet(View.Bands.Select(b =>
            new AeccProfileViewBandSetItem(b, Get<BandStyle>(b.BandStyleId), Get<Profile>(b.Profile1Id), Get<Profile>(b.Profile2Id))));
        /// <summary>The drawing point of a station and elevation; no view line there (null).</summary>
        public void FindXYAtStationAndElevation(double Station, double Elevation, out double X, out double Y, out object pVOLine)
        {
            double x = 0, y = 0;
            View.FindXYAtStationAndElevation(Station, Elevation, ref x, ref y);
            X = x;
            Y = y;
            pVOLine = null;
        }
        /// <summary>Everything is read from the drawing when asked, so there is nothing to bring up to date.</summary>
        public void Update() { }
    }

    public partial class AeccProfileViews : AeccCollection<AeccProfileView>
    {
        internal AeccProfileViews(IEnumerable<ProfileView> views) : base(views.Select(v => new AeccProfileView(v))) { }
    }

    public partial class AeccProfileViewStyle
    {
        private readonly ProfileViewStyle style;
        internal AeccProfileViewStyle(ProfileViewStyle style) { this.style = style ?? new ProfileViewStyle(); }
        public string Name => style.Name;
        public AeccAxisStyle LeftAxis => new AeccAxisStyle(style);
    }

    public partial class AeccAxisStyle
    {
        private readonly ProfileViewStyle style;
        internal AeccAxisStyle(ProfileViewStyle style) { this.style = style; }
        public double Offset => style.AxisOffset;
        public AeccDisplayStyle DisplaySyle2d => new AeccDisplayStyle(style.AxisLayer, style.AxisColor);
        public AeccTickStyle MajorTickStyle => new AeccTickStyle(style.MajorTickInterval, style.MajorTickSize, style.MajorTickHeight, style.MajorTickText);
        public AeccTickStyle MinorTickStyle => new AeccTickStyle(style.MinorTickInterval, style.MinorTickSize, style.MajorTickHeight, "");
    }

    public partial class AeccTickStyle
    {
        internal AeccTickStyle(double interval, double size, double height, string text) { Interval = interval; Size = size; Height = height; Text = text; }
        public double Interval { get; }
        public double Size { get; }
        /// <summary>Text height of the tick labels.</summary>
        public double Height { get; }
        public string Text { get; }
    }

    public interface IAeccDisplayStyle
    {
        string Layer { get; }
        int Color { get; }
    }

    public partial class AeccDisplayStyle : IAeccDisplayStyle
    {
        internal AeccDisplayStyle(string layer, int color) { Layer = layer; Color = color; }
        public string Layer { get; }
        public int Color { get; }
    }

    public interface IAeccProfileViewBandSet
    {
        int Count { get; }
        AeccProfileViewBandSetItem Item(int index);
    }

    public partial class AeccProfileViewBandSet : AeccCollection<AeccProfileViewBandSetItem>, IAeccProfileViewBandSet
    {
        internal AeccProfileViewBandSet(IEnumerable<AeccProfileViewBandSetItem> items) : base(items) { }
    }

    public interface IAeccProfileViewBandSetItem
    {
        AeccBandStyle BandStyle { get; }
        AeccProfile Profile1 { get; }
        AeccProfile Profile2 { get; }
        double Gap { get; }
    }

    public partial class AeccProfileViewBandSetItem : IAeccProfileViewBandSetItem
    {
        private readonly ProfileViewBand band;
        private readonly BandStyle style;
        private readonly Profile p1, p2;
        internal AeccProfileViewBandSetItem(ProfileViewBand band, BandStyle style, Profile p1, Profile p2) { this.band = band; this.style = style; this.p1 = p1; this.p2 = p2; }
        /// <summary>Null for a band without a style.</summary>
        public AeccBandStyle BandStyle => style == null ? null : new AeccBandStyle(style);
        public AeccProfile Profile1 => p1 == null ? null : new AeccProfile(p1);
        public AeccProfile Profile2 => p2 == null ? null : new AeccProfile(p2);
        public double Gap => band.Gap;
    }

    // ---- band styles ----

    public interface IAeccBandStyle
    {
        string Name { get; }
        AeccBandStyleType Type { get; }
        double Height { get; }
        AeccDisplayStyle BorderDisplayStyle2d { get; }
        AeccDisplayStyle TitleBoxDisplayStyle2d { get; }
        AeccDisplayStyle TitleBoxTextDisplayStyle2d { get; }
        AeccBandTitleStyle TitleStyle { get; }
    }

    public interface IAeccBandProfileDataStyle { string Name { get; } AeccBandLabelStyle MajorIncrementLabelStyle { get; } }
    public interface IAeccBandVerticalGeometryStyle { string Name { get; } AeccBandLabelStyle UphillTangentLabelStyle { get; } }
    public interface IAeccBandHorizontalGeometryStyle { string Name { get; } AeccBandLabelStyle TangentLabelStyle { get; } }
    public interface IAeccBandSuperElevationStyle { string Name { get; } AeccBandLabelStyle NormalCrownLocationLabelStyle { get; } }

    /// <summary>View of a band style; its one label stands for the label of whichever kind of band it is.</summary>
    public partial class AeccBandStyle : IAeccBandStyle, IAeccBandProfileDataStyle, IAeccBandVerticalGeometryStyle, IAeccBandHorizontalGeometryStyle, IAeccBandSuperElevationStyle
    {
        private readonly BandStyle style;
        internal AeccBandStyle(BandStyle style) { this.style = style; }
        public string Name => style.Name;
        public AeccBandStyleType Type => (AeccBandStyleType)(int)style.Type;
        public double Height => style.Height;
        public AeccDisplayStyle BorderDisplayStyle2d => new AeccDisplayStyle(style.Layer, style.Color);
        /// <summary>
        /// The title box and its text reuse the border's layer and color in this stub. The host's
        /// band style keeps a separate display style for each of the three.
        /// </summary>
        public AeccDisplayStyle TitleBoxDisplayStyle2d => BorderDisplayStyle2d;
        public AeccDisplayStyle TitleBoxTextDisplayStyle2d => BorderDisplayStyle2d;
        public AeccBandTitleStyle TitleStyle => new AeccBandTitleStyle(style);
        private AeccBandLabelStyle Label => new AeccBandLabelStyle(style);
        public AeccBandLabelStyle MajorIncrementLabelStyle => Label;
        public AeccBandLabelStyle UphillTangentLabelStyle => Label;
        public AeccBandLabelStyle TangentLabelStyle => Label;
        public AeccBandLabelStyle NormalCrownLocationLabelStyle => Label;
    }

    public interface IAeccBandTitleStyle
    {
        string Text { get; }
        double OffsetFromBand { get; }
        double TextBoxWidth { get; }
        double TextHeight { get; }
    }

    public partial class AeccBandTitleStyle : IAeccBandTitleStyle
    {
        private readonly BandStyle style;
        internal AeccBandTitleStyle(BandStyle style) { this.style = style; }
        public string Text => style.TitleText;
        public double OffsetFromBand => style.TitleOffset;
        public double TextBoxWidth => style.TitleWidth;
        public double TextHeight => style.TitleTextHeight;
    }

    public partial class AeccBandLabelStyle
    {
        private readonly BandStyle style;
        internal AeccBandLabelStyle(BandStyle style) { this.style = style; }
        public AeccLabelStyleTextComponents TextComponents =>
            new AeccLabelStyleTextComponents(new[] { new AeccLabelStyleTextComponent(style.LabelContents, style.LabelHeight, style.LabelColor) });
        public IAeccBandTickStyle TickStyle => new AeccBandTickStyle { SmallTicksAtTopSize = style.LabelTickSize };
    }

    public interface IAeccBandTickStyle { double SmallTicksAtTopSize { get; } }
    public partial class AeccBandTickStyle : IAeccBandTickStyle { public double SmallTicksAtTopSize { get; set; } }

    /// <summary>The band styles of a drawing of one kind: profile data (text, feature and profile bands),
    /// vertical geometry (graph bands), horizontal geometry, superelevation (none here).</summary>
    public partial class AeccBandStyles : IAeccBandProfileDataStyles, IAeccBandVerticalGeometryStyles, IAeccBandHorizontalGeometryStyles, IAeccBandSuperElevationStyles
    {
        private readonly List<BandStyle> styles;
        internal AeccBandStyles(IEnumerable<BandStyle> styles) { this.styles = styles.ToList(); }
        public int Count => styles.Count;
        private AeccBandStyle At(int index) => new AeccBandStyle(styles[index]);
        IAeccBandProfileDataStyle IAeccBandProfileDataStyles.this[int index] => At(index);
        IAeccBandVerticalGeometryStyle IAeccBandVerticalGeometryStyles.this[int index] => At(index);
        IAeccBandHorizontalGeometryStyle IAeccBandHorizontalGeometryStyles.this[int index] => At(index);
        IAeccBandSuperElevationStyle IAeccBandSuperElevationStyles.this[int index] => At(index);
    }

    public interface IAeccBandProfileDataStyles { int Count { get; } IAeccBandProfileDataStyle this[int index] { get; } }
    public interface IAeccBandVerticalGeometryStyles { int Count { get; } IAeccBandVerticalGeometryStyle this[int index] { get; } }
    public interface IAeccBandHorizontalGeometryStyles { int Count { get; } IAeccBandHorizontalGeometryStyle this[int index] { get; } }
    public interface IAeccBandSuperElevationStyles { int Count { get; } IAeccBandSuperElevationStyle this[int index] { get; } }

    public interface IAeccProfileViewBandStyles
    {
        IAeccBandProfileDataStyles ProfileDataBandStyles { get; }
        IAeccBandVerticalGeometryStyles VerticalGeometryBandStyles { get; }
        IAeccBandHorizontalGeometryStyles HorizontalGeometryBandStyles { get; }
        IAeccBandSuperElevationStyles SuperElevationBandStyles { get; }
    }

    public partial class AeccProfileViewBandStyles : IAeccProfileViewBandStyles
    {
        private readonly Database db;
        internal AeccProfileViewBandStyles(Database db) { this.db = db; }
        private AeccBandStyles Of(params BandStyleType[] types) => new AeccBandStyles(db.Objects.OfType<BandStyle>().Where(s => types.Contains(s.Type)));
        public IAeccBandProfileDataStyles ProfileDataBandStyles => Of(BandStyleType.Text, BandStyleType.Feature, BandStyleType.Profile);
        public IAeccBandVerticalGeometryStyles VerticalGeometryBandStyles => Of(BandStyleType.Graph);
        public IAeccBandHorizontalGeometryStyles HorizontalGeometryBandStyles => Of(BandStyleType.HorizontalGeometry);
        public IAeccBandSuperElevationStyles SuperElevationBandStyles => Of();
    }

    // ---- the drawing and its settings ----

    public interface IAeccDatabase
    {
        AeccSites Sites { get; }
        IAeccSettingsRoot Settings { get; }
    }

    public partial class AeccDatabase : IAeccDatabase
    {
        internal AeccDatabase(Database db) { Database = db; }
        internal Database Database { get; }
        public AeccSites Sites => new AeccSites();
        public IAeccSettingsRoot Settings => new AeccSettings(Database);
    }

    public interface IAeccSettingsRoot { IAeccSettingsDrawing DrawingSettings { get; } }
    public interface IAeccSettingsDrawing { IAeccSettingsUnitZone UnitZoneSettings { get; } }
    public interface IAeccSettingsUnitZone { double DrawingScale { get; set; } }

    /// <summary>The drawing settings, read from and written to the civil settings object of the drawing.</summary>
    public partial class AeccSettings : IAeccSettingsRoot, IAeccSettingsDrawing, IAeccSettingsUnitZone
    {
        private readonly Database db;
        internal AeccSettings(Database db) { this.db = db; }
        private Civil.Settings.SettingsDrawing Drawing => Civil.ApplicationServices.CivilDocument.GetCivilDocument(db).Settings.DrawingSettings;
        public IAeccSettingsDrawing DrawingSettings => this;
        public IAeccSettingsUnitZone UnitZoneSettings => this;
        public double DrawingScale { get => Drawing.DrawingScale; set => Drawing.DrawingScale = value; }
    }
}

namespace Autodesk.AECC.Interop.UiLand
{
    using Autodesk.AECC.Interop.Land;

    public interface IAeccApplication
    {
        AeccDocument ActiveDocument { get; }
    }

    [System.Runtime.InteropServices.ProgId("AeccXUiLand.AeccApplication.13.9")]
    public partial class AeccApplication : IAeccApplication
    {
        public AeccDocument ActiveDocument => new AeccDocument(AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database);
    }

    public interface IAeccDocument
    {
        AeccDatabase Database { get; }
        AeccAlignmentsSiteless AlignmentsSiteless { get; }
        AeccSites Sites { get; }
        IAeccProfileViewBandStyles ProfileViewBandStyles { get; }
    }

    public partial class AeccDocument : IAeccDocument
    {
        private readonly Database db;
        internal AeccDocument(Database db) { this.db = db; }
        public AeccDatabase Database => new AeccDatabase(db);
        public AeccAlignmentsSiteless AlignmentsSiteless => new AeccAlignmentsSiteless(db.Objects.OfType<Alignment>());
        public AeccSites Sites => new AeccSites();
        public IAeccProfileViewBandStyles ProfileViewBandStyles => new AeccProfileViewBandStyles(db);
    }
}
