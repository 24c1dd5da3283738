/*
 * Writes a multi-line description built from LandXML attribute values onto an alignment. When the
 * object really is an alignment, it also records the alignment's id in the shared Stack singleton.
 * Each attribute arrives as an object that is either an XAttribute or null, and getValue turns
 * null into empty text, so a missing attribute leaves an empty value after its label instead of
 * failing. The three private helpers map boolean and numeric attributes to display text and fall
 * back to empty text when the value does not parse.
 */
using Autodesk.Civil.DatabaseServices;
using Legacy.WPF;
using System.Collections.Generic;
using System.Globalization;
using LandXmlInEx.GeneralImport;
using ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId;
using DBObject = Autodesk.AutoCAD.DatabaseServices.DBObject;

namespace LandXmlInEx.Builder
{
    public class AlignmentDescriptionBuilder : Builder<AlignmentDescriptionBuilder>
    {
        public void Build(DBProvider provider, ObjectId id, object projectName, object projectPhase, object criterion, object datum, object method, object interval_main, object interval_sub,
            object designGmType, object classification, object trafficVolume, object side, object normalCrown, object singleLaneRoad, object useSlopeList)
        {
            // Labels are joined with CRLF, and the text ends with one. The calculation-method line
            // holds a fixed value rather than a parameter.
            string description =
                    "プロジェクト名 = " + getValue(projectName) +
                    "\r\n事業段階 = " + getValue(projectPhase) +
                    "\r\n適用基準 = " + getValue(criterion) +
                    "\r\n鉛直原子 = " + getValue(datum) +
                    "\r\n構築物情報 = " + getValue(designGmType) +
                    "\r\n規格・等級 = " + getValue(classification) +
                    "\r\n設計交通量 = " + getValue(trafficVolume) +
                    "\r\n左右岸区分 = " + getValue(side) +
                    "\r\n線形計算手法名 = 要素法" +
                    "\r\n主測点間隔 = " + getValue(interval_main) +
                    "\r\n副測点間隔 = " + getValue(interval_sub) +
                    "\r\n直線部横断勾配 = " + GetDoubleValue(normalCrown) +
                    "\r\n一車線道路又は多車線 = " + GetLaneTypeValue(singleLaneRoad) +
                    "\r\n任意横断勾配リスト = " + GetuseSlopeListValue(useSlopeList) + "\r\n";
            // The object is opened for read and upgraded only after the type check. An id that is
            // not an alignment is left unchanged, and Stack.Instance.AlignmentId is not touched.
            using (DBObject obj = provider.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead))
            {
                if (obj is Alignment )
                {
                    var alignment = obj as Alignment;
                    alignment.UpgradeOpen();
                    alignment.Description = description;

                    Stack.Instance.AlignmentId = id;

                }
            }

        }

        /// <summary>
        /// 一車線道路又は多車線の箇所
        /// </summary>
        private string GetLaneTypeValue(object singleLaneRoad)
        {
            bool value;
            // bool.TryParse accepts "true" or "false" in any letter case, so "True" gives the
            // single-lane label and "false" gives the multi-lane label. An absent attribute or any
            // other text gives empty text.
            if (!bool.TryParse(getValue(singleLaneRoad), out value))
            {
                return "";
            }
            if (value)
            {
                return "一車線";
            }
            else
            {
                return "多車線";
            }
        }

        /// <summary>
        /// 任意横断勾配リストの箇所
        /// </summary>
        private string GetuseSlopeListValue(object useSlopeList)
        {
            bool value;
            // Parses the same way as the lane helper: true gives the yes label, false gives the no
            // label, and anything else gives empty text.
            if (!bool.TryParse(getValue(useSlopeList), out value))
            {
                return "";
            }
            if (value)
            {
                return "はい";
            }
            else
            {
                return "いいえ";
            }
        }

        /// <summary>
        /// LandXmlに記載されている「直線部横断勾配」の値を返す
        /// </summary>
        private string GetDoubleValue(object doubleObject)
        {
            double value;
            // The value is parsed and reprinted with the invariant culture, which normalises the
            // text: "1,234.50" becomes "1234.5", and "2.0" becomes "2".
            if (!double.TryParse(getValue(doubleObject), NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out value))
            {
                return "";
            }
            return value.ToString(CultureInfo.InvariantCulture);
        }
    }
}
