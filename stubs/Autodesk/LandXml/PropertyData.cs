// Plain stand-in of the CAD host's API: property set definitions and the property sets attached to objects.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Aec.PropertyData
{
    public enum DataType { Integer = 0, Real = 1, Text = 2, TrueFalse = 3, AutoIncrement = 4, AlphaIncrement = 5, List = 6, Graphic = 7 }
}

namespace Autodesk.Aec.PropertyData.DatabaseServices
{
    public partial class PropertyDefinition
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public DataType DataType { get; set; } = DataType.Text;
        /// <summary>
        /// Empty in this stub, unlike the host, where these set the definition's standard and
        /// database default values.
        /// </summary>
        public void SetToStandard(Database db) { }
        public void SubSetDatabaseDefaults(Database db) { }
    }

    public partial class PropertySetDefinition : DBObject
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public List<PropertyDefinition> Definitions { get; set; } = new List<PropertyDefinition>();
        private StringCollection appliesTo = new StringCollection();
        public void SetToStandard(Database db) { }
        public void SubSetDatabaseDefaults(Database db) { }
        /// <summary>
        /// appliesToAll is ignored here, unlike the host, where it makes the definition apply to
        /// all object classes.
        /// </summary>
        public void SetAppliesToFilter(StringCollection filter, bool appliesToAll) => appliesTo = filter;
    }

    /// <summary>The drawing's property set definitions by name.</summary>
    public partial class DictionaryPropertySetDefinitions
    {
        private readonly Database db;
        public DictionaryPropertySetDefinitions(Database database) { db = database; }
        private PropertySetDefinition Find(string name) =>
            db.Objects.OfType<PropertySetDefinition>().FirstOrDefault(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));
        public bool Has(string name, Transaction tr) => Find(name) != null;
        public ObjectId GetAt(string name) => Find(name)?.ObjectId ?? throw new AutoCAD.Runtime.Exception(AutoCAD.Runtime.ErrorStatus.KeyNotFound, name);
        public void AddNewRecord(string name, PropertySetDefinition def)
        {
            if (Find(name) != null) throw new AutoCAD.Runtime.Exception(AutoCAD.Runtime.ErrorStatus.DuplicateRecordName, name);
            def.Name = name;
            db.Register(def);
        }
    }

    /// <summary>The values of one definition's properties on one object.</summary>
    public partial class PropertySet : DBObject
    {
        public ObjectId PropertySetDefinition { get; set; }
        public ObjectId Owner { get; set; }
        public List<PropertyValue> Values { get; set; } = new List<PropertyValue>();
        public string PropertySetDefinitionName => (PropertySetDefinition.GetObject(OpenMode.ForRead) as PropertySetDefinition)?.Name;
        private List<PropertyDefinition> Definitions => ((PropertySetDefinition)PropertySetDefinition.GetObject(OpenMode.ForRead)).Definitions;
        public int PropertyNameToId(string name)
        {
            int i = Definitions.FindIndex(d => d.Name == name);
            if (i < 0) throw new AutoCAD.Runtime.Exception(AutoCAD.Runtime.ErrorStatus.KeyNotFound, name);
            return i;
        }
        public void SetAt(int id, object value)
        {
            var name = Definitions[id].Name;
            Values.RemoveAll(v => v.Name == name);
            // The value is stored as text whatever the property's DataType, unlike the host, which
            // keeps it as a typed value.
            Values.Add(new PropertyValue { Name = name, Value = Convert.ToString(value) });
        }
    }

    public partial class PropertyValue
    {
        public string Name { get; set; }
        public string Value { get; set; }
    }

    public static partial class PropertyDataServices
    {
        public static void AddPropertySet(DBObject obj, ObjectId definitionId)
        {
            if (GetPropertySets(obj).Any(id => ((PropertySet)id.GetObject(OpenMode.ForRead)).PropertySetDefinition == definitionId)) return;
            obj.Database.Register(new PropertySet { PropertySetDefinition = definitionId, Owner = obj.ObjectId });
        }

        public static ObjectIdCollection GetPropertySets(DBObject obj) =>
            new ObjectIdCollection(obj.Database.Objects.OfType<PropertySet>().Where(s => s.Owner == obj.ObjectId).Select(s => s.ObjectId).ToArray());
    }
}
