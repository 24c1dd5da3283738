// Plain stand-in of the CAD host's civil API: COGO points, point groups and user-defined point
// properties (UDPs). A point names its primary point group by id and keeps its UDP values by name.
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;

namespace Autodesk.Civil.DatabaseServices
{
    /// <summary>A user-defined property that COGO points can carry, held in the drawing.</summary>
    public abstract partial class UDP : DBObject
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
    }
    public partial class UDPString : UDP { public string DefaultValue { get; set; } = ""; }
    public partial class UDPDouble : UDP { public double DefaultValue { get; set; } = double.NaN; }

    public partial class UDPValue
    {
        public string Name { get; set; } = "";
        public string Value { get; set; } = "";
    }

    public partial class CogoPoint : Entity
    {
        public uint PointNumber { get; set; }
        public string PointName { get; set; }
        public string RawDescription { get; set; } = "";
        public double Easting { get; set; }
        public double Northing { get; set; }
        public double Elevation { get; set; }
        public Point3d Location => new Point3d(Easting, Northing, Elevation);
        public ObjectId PrimaryPointGroupId { get; set; }
        public List<UDPValue> UDPValues { get; set; } = new List<UDPValue>();

        private string Raw(UDP udp) => UDPValues.FirstOrDefault(v => v.Name == udp.Name)?.Value;
        public string GetUDPValue(UDPString udp) => Raw(udp) ?? udp.DefaultValue;
        public double GetUDPValue(UDPDouble udp) =>
            Raw(udp) is string s ? double.Parse(s, CultureInfo.InvariantCulture) : udp.DefaultValue;
        public void SetUDPValue(UDPString udp, string value) => Set(udp, value);
        public void SetUDPValue(UDPDouble udp, double value) => Set(udp, value.ToString("R", CultureInfo.InvariantCulture));
        private void Set(UDP udp, string value)
        {
            UDPValues.RemoveAll(v => v.Name == udp.Name);
            UDPValues.Add(new UDPValue { Name = udp.Name, Value = value });
        }
    }

    public partial class PointGroup : DBObject
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
    }

    /// <summary>The ids of the drawing's COGO points.</summary>
    public partial class CogoPointCollection : IEnumerable<ObjectId>
    {
        /// <summary>
        /// Unlike Civil 3D's CogoPointCollection, this one can only count and list ids, with no Add
        /// or Remove, so points reach the drawing only as database objects.
        /// </summary>
        private readonly CivilDocument doc;
        internal CogoPointCollection(CivilDocument doc) { this.doc = doc; }
        public int Count => doc.All<CogoPoint>().Count();
        public IEnumerator<ObjectId> GetEnumerator() => doc.Ids<CogoPoint>().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>The ids of the drawing's point groups.</summary>
    public partial class PointGroupCollection : IEnumerable<ObjectId>
    {
        private readonly CivilDocument doc;
        internal PointGroupCollection(CivilDocument doc) { this.doc = doc; }
        public int Count => doc.All<PointGroup>().Count();
        public IEnumerator<ObjectId> GetEnumerator() => doc.Ids<PointGroup>().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
