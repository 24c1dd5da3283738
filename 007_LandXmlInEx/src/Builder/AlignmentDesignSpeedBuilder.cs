/*
 * Seeds an alignment's design speed table with one entry at its starting station, taking the speed
 * from a LandXML attribute. Nothing is added when the attribute is null, when the object is not an
 * alignment, or when the alignment already has design speeds.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using Legacy.WPF;
using System;
using System.Globalization;
using ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId;
using DBObject = Autodesk.AutoCAD.DatabaseServices.DBObject;

namespace LandXmlInEx.Builder
{
    /// <summary>
    /// alignmentに設計速度情報を登録する。
    /// 実行前に「開始点」の情報が登録されている必要がある。
    /// </summary>
    internal class AlignmentDesignSpeedBuilder : Builder<AlignmentDesignSpeedBuilder>
    {
        public void Build(DBProvider provider, ObjectId id, object designSpeed)
        {
            if (designSpeed == null)      //DesignSpeed要素がLandXmlにない場合はスルー
            {
                return;
            }
            try
            {
                using (DBObject obj = provider.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead))
                {
                    if (obj is Alignment)
                    {
                        var alignment = obj as Alignment;
                        alignment.UpgradeOpen();
                        double startSta = 0, startSpeed = 0;
                        startSta = alignment.StartingStation;
                        // double.Parse runs before the Count check. An empty or non-numeric value
                        // therefore throws FormatException even when speeds already exist, and the
                        // catch passes it on to the caller.
                        startSpeed = double.Parse(getValue(designSpeed), CultureInfo.InvariantCulture);
                        // Example: a starting station of 1000 and the attribute "60" add one entry
                        // (1000, 60). A second call finds Count 1 and adds nothing.
                        if (alignment.DesignSpeeds.Count == 0)
                        {
                            alignment.DesignSpeeds.Add(startSta, startSpeed);
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
