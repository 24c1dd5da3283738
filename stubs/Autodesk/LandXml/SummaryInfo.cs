// Plain stand-in of the CAD host's API: the drawing's summary information and its custom properties.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class Database
    {
        /// <summary>The drawing's summary information; set replaces it.</summary>
        public DatabaseSummaryInfo SummaryInfo { get; set; } = new DatabaseSummaryInfo();
    }

    public partial class DatabaseSummaryInfo
    {
        internal readonly Dictionary<string, string> Custom = new Dictionary<string, string>();
    }

    public partial class DatabaseSummaryInfoBuilder
    {
        public DatabaseSummaryInfoBuilder(DatabaseSummaryInfo info)
        {
            foreach (var kv in info.Custom) CustomPropertyTable[kv.Key] = kv.Value;
        }
        public IDictionary CustomPropertyTable { get; } = new Hashtable();

        public DatabaseSummaryInfo ToDatabaseSummaryInfo()
        {
            var info = new DatabaseSummaryInfo();
            foreach (DictionaryEntry kv in CustomPropertyTable) info.Custom[(string)kv.Key] = (string)kv.Value;
            return info;
        }
    }
}
