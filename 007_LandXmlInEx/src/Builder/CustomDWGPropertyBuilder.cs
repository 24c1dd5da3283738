/*
 * Writes a custom drawing property to the active document. The value is set in a builder made from
 * the current summary info, and the rebuilt summary info is then assigned back to the database.
 * The object overload ignores a null value.
 */
using Autodesk.AutoCAD.DatabaseServices;

namespace LandXmlInEx.Builder
{
    public class CustomDWGPropertyBuilder : Builder<CustomDWGPropertyBuilder>
    {
        public void SetCustomProperty(string key, string value)
        {
            Autodesk.AutoCAD.DatabaseServices.Database db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
            var newDwgProp = new DatabaseSummaryInfoBuilder(db.SummaryInfo);
            newDwgProp.CustomPropertyTable[key] = value;
            db.SummaryInfo = newDwgProp.ToDatabaseSummaryInfo();
        }
        public void SetCustomProperty(string key, object value)
        {
            if (value is not null)
            {
                SetCustomProperty(key, getValue(value));
            }
        }
    }
}
