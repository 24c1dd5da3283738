/*
 * Wraps the AEC property data API. CreatePropertyDefinition builds single property definitions,
 * and CreatePsetDefinition gathers them into a named set definition limited to one object type, or
 * reuses an existing one with that name. AssignPropertySetToObjects attaches the set to each
 * object, and SetPropertySetValues writes values by property name. Only CreatePsetDefinition and
 * AssignPropertySetToObject start transactions.
 */
using Autodesk.Aec;
using Autodesk.Aec.PropertyData.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using PropertyDefinition = Autodesk.Aec.PropertyData.DatabaseServices.PropertyDefinition;

namespace LandXmlInEx
{
    public static class Util
    {
        /// <summary>
        /// Returns the existing definition when one with this name is already in the dictionary;
        /// the freshly built def is then disposed without being added. Any exception gives null,
        /// so callers must check for it.
        /// </summary>
        public static PropertySetDefinition CreatePsetDefinition(Document doc, string propSetDefName, string propSetDefDescription, string targetObjectName,List<PropertyDefinition> propertyDefinitionList)
        {
            Database db = doc.Database;
            try
            {
                PropertySetDefinition def = new PropertySetDefinition();
                // Standard values and database defaults are applied first, so the description,
                // filter and properties set below override them.
                def.SetToStandard(db);
                def.SubSetDatabaseDefaults(db);
                def.Description = propSetDefDescription;
                bool searchChildren = false;
                StringCollection filters = new StringCollection();
                filters.Add(targetObjectName);
                def.SetAppliesToFilter(filters, searchChildren);

                foreach (var propertyDefinition in propertyDefinitionList)
                {
                    def.Definitions.Add(propertyDefinition);
                }

                using (Transaction trans = db.TransactionManager.StartTransaction())
                {
                    DictionaryPropertySetDefinitions dict =
                        new DictionaryPropertySetDefinitions(db);
                    // When the name already exists, the description, filter and property
                    // definitions passed in are not applied to the stored definition.
                    if (dict.Has(propSetDefName, trans))
                    {
                        def.Dispose();
                        return (PropertySetDefinition)trans.GetObject(dict.GetAt(propSetDefName),OpenMode.ForRead);
                    }

                    // The name lives on the dictionary record rather than on def.
                    // AddNewlyCreatedDBObject hands the new object to the transaction, and Commit
                    // makes it permanent.
                    dict.AddNewRecord(propSetDefName, def);
                    trans.AddNewlyCreatedDBObject(def, true);
                    trans.Commit();
                }
                return def;
            }
            catch (System.Exception)
            {
                return null;
            }

        }

        /// <summary>
        /// Each object gets its own transaction. On failure the cause is wrapped in
        /// ApplicationException and the transaction is left uncommitted, so that object's change is
        /// rolled back.
        /// </summary>
        private static void AssignPropertySetToObject(Document doc, PropertySetDefinition propSetDef, ObjectId targetObjectId)
        {
            using (Transaction trans = doc.Database.TransactionManager.StartTransaction())
            {
                try
                {
                    var tobj = trans.GetObject(targetObjectId, OpenMode.ForWrite);
                    if (tobj != null)
                    {
                        PropertyDataServices.AddPropertySet(tobj, propSetDef.ObjectId);
                    }

                    trans.Commit();
                }
                catch (System.Exception ex)
                {
                    throw new ApplicationException("プロパティセットの割り当て中にエラーが発生しました。", ex);
                }
            }
        }

        public static void AssignPropertySetToObjects(Document doc, PropertySetDefinition propSetDef, ObjectIdCollection targetObjectList)
        {
            // A null or empty collection does nothing.
            if (targetObjectList == null || targetObjectList.Count == 0)
                return;

            // Stops at the first object that throws. Objects handled earlier keep their property
            // set, because each was committed separately.
            foreach (ObjectId targetId in targetObjectList)
            {
                AssignPropertySetToObject(doc, propSetDef, targetId);
            }
        }

        public static PropertyDefinition CreatePropertyDefinition(Database db, string propDefName, string propDefDesc, Autodesk.Aec.PropertyData.DataType propDefType)
        {
            // The definition is only configured here and is not added to the database.
            // CreatePsetDefinition adds such definitions to a set definition's Definitions.
            PropertyDefinition def = new PropertyDefinition();
            def.SetToStandard(db);
            def.SubSetDatabaseDefaults(db);
            def.Name = propDefName;
            def.Description = propDefDesc;
            def.DataType = propDefType;
            return def;
        }

        //PropertySetの値を設定
        public static void SetPropertySetValues(PropertySet propSet, Dictionary<string, object> values)
        {

            // Each name is mapped to its property id. A pair whose name is unknown or whose value
            // is rejected throws inside the try and is skipped without notice, so the remaining
            // pairs are still written.
            foreach (var kvp in values)
            {
                try
                {
                    int id = propSet.PropertyNameToId(kvp.Key);
                    propSet.SetAt(id, kvp.Value);
                }
                catch
                {
                }
            }
        }
    }
}
