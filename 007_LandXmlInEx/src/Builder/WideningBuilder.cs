/*
 * Creates Civil 3D offset alignments with widening regions from LandXML widening and cross-section
 * data, and tags each one with a property set value. Build sorts the widening child values into
 * left and right string lists. SplitOneWidening groups each list into blocks, and each block is
 * paired with a step value per cross-section group to make Models.WideningData items. If the left
 * and right lists are identical, each item gets its own offset alignment; otherwise one near-zero
 * offset alignment receives every widening. For each widening, the region is found by start
 * station, its transitions are set, and the property set is written.
 */
using Autodesk.Aec.PropertyData;
using Autodesk.Aec.PropertyData.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Settings;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.ConstrainedExecution;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;

namespace LandXmlInEx.Builder;

internal class WideningBuilder : Builder<WideningBuilder>
{
    List<ObjectId> _offsetAlignmentIDs = new List<ObjectId>();
    /// <summary>
    /// Counts how often ReturnAlignmentName has handed out each name, so a repeated name gets a
    /// numeric suffix. The counts persist between Build calls until they are cleared after a build
    /// on an alignment.
    /// </summary>
    private Dictionary<String, int> _alignmentNameDic = new Dictionary<String, int>();
    /// <summary>
    /// Set in Build by comparing the left and right widening lists. It chooses between one
    /// alignment per widening and a single shared alignment.
    /// </summary>
    private bool _isBothSide;
    public void Build(DBProvider provider, ObjectId id, XmlNamespaceManager namespaceManager, List<Object> wideningList, List<Object> crossSectList, Object classificationValue, ref List<ObjectId> offsetAlignmentIDs)
    {
        try
        {
            // An empty widening list returns before any property set definition or alignment is
            // created.
            if (wideningList.Count == 0)
            {
                return;
            }
            var civDoc = CivilApplication.ActiveDocument;

            List<PropertyDefinition> propertyDefinitionList = new List<PropertyDefinition>();
            // The definition is built once per Build and reused for every offset alignment created
            // below.
            PropertySetDefinition propertySetDefinition = this.CreateWideningPsetDefinition(propertyDefinitionList);

            List<String> allWideningLeftList = new List<String>();
            List<String> allwideningRightList = new List<String>();

            MakeWideningList(wideningList, ref allWideningLeftList, ref allwideningRightList);

            // SequenceEqual compares the value strings in order, so the same values listed in a
            // different order count as different sides.
            if (allWideningLeftList.SequenceEqual(allwideningRightList))
            {
                _isBothSide = true;
            }
            else
            {
                _isBothSide = false;
            }


            //横断データから拡幅幅を取得するためのリスト
            var crossSectsForWideningDataList = new List<Models.CrossSectsForWideningData>();

            //横断グループタグをまわす
            foreach (var crossSectGroup in crossSectList)
            {
                // Both attributes are read directly, and together with step they make one record
                // per cross-section group.
                var sta = (crossSectGroup as XElement).Attribute("sta").Value;
                var desc = (crossSectGroup as XElement).Attribute("name").Value;

                // Default used when neither the classification nor any surface supplies a value.
                var step = "3.0";

                //横断面タグをまわす
                var isDecided = false;

                var isNotCarried = true;

                // The classification lookup runs once per cross-section surface but gives the same
                // value each time; a width read from the surface data below overrides it, and is
                // not overwritten by it on a later surface.
                foreach (var crossSect in ((IEnumerable<object>)(crossSectGroup as XElement).XPathEvaluate("./prefix:DesignCrossSectSurf", namespaceManager)).ToList())
                {
                    if (classificationValue != null && isNotCarried)
                    {
                        //取得した設計速度から拡幅幅を決定
                        step = this.GetWideningOffSet(classificationValue.ToString());
                    }



                    //「道路面」の方で比較するのが失敗したらこっちを使う
                    if (isNotCarried && (crossSect as XElement).Attribute("name").Value == "道路面")
                    {

                        // The PntList2D text is split on single spaces, and every token becomes
                        // one number in the list.
                        var heightList = (crossSect as XElement).XPathEvaluate("string(./prefix:PntList2D)", namespaceManager).ToString().Split(' ');

                        var heightDoubleList = new List<Double>();
                        foreach (var height in heightList)
                        {
                            var heightDouble = 0.0;

                            // A token that fails to parse leaves heightDouble at 0.0, so it is
                            // added as a zero and can become the 0.0 found below.
                            Double.TryParse(height, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out heightDouble);

                            heightDoubleList.Add(heightDouble);
                        }

                        heightDoubleList.Sort();

                        // After the ascending sort, the entry just before the first 0.0 is the
                        // value picked. Example: "-3.5 0.02 0 0 3.5 0.02" sorts to -3.5, 0, 0,
                        // 0.02, 0.02, 3.5; the first 0.0 is at index 1, so stepForHikkake is -3.5.
                        var indexOfCarried = heightDoubleList.IndexOf(0.0);

                        var stepForHikkake = heightDoubleList[indexOfCarried - 1];

                        // Invariant culture keeps a dot as the decimal separator whatever the
                        // machine's culture is.
                        step = stepForHikkake.ToString(CultureInfo.InvariantCulture);

                        // Clearing the flag stops both this branch and the classification lookup
                        // for the later surfaces of this group.
                        isNotCarried = false;
                    }


                    //横断面の走査：名前で比較するやり方
                    if ((crossSect as XElement).Attribute("name").Value == "Carriageway" && (crossSect as XElement).Attribute("desc").Value == "道路面")
                    {
                        //横断面を走査
                        foreach (var point in ((IEnumerable<object>)(crossSect as XElement).XPathEvaluate("./prefix:CrossSectPnt", namespaceManager)).ToList())
                        {
                            // XAttribute.ToString gives text of the form code="...". Because
                            // "code" has no capital letters, the R/L test below only matches
                            // letters in the value.
                            var pointName = (point as XElement).Attribute("code");

                            //道路面部のうち、左端・右端のものを取得
                            if (pointName.ToString().Contains("R") || pointName.ToString().Contains("L"))
                            {
                                //横断点を保存
                                step = (point as XElement).FirstNode.ToString().Split(' ')[0];

                                // The first space-separated token of the point's first child node
                                // becomes step and replaces any value set above. isDecided then
                                // ends the surface loop, so later surfaces cannot change it.
                                isDecided = true;

                                break;
                            }
                        }
                    }

                    if (isDecided)
                    {
                        break;
                    }
                }

                // One record is added per cross-section group, even when no surface changed step
                // from its default or classification value.
                crossSectsForWideningDataList.Add(new Models.CrossSectsForWideningData(sta, desc, step));
            }

            // The result holds every left block first, then every right block, each built with the
            // same cross-section records.
            var wideningDataList = this.MakeWideningData(allWideningLeftList, allwideningRightList, crossSectsForWideningDataList);

            ////まずは道路線形取得
            using (var obj = provider.Transaction.GetObject(id, OpenMode.ForRead))
            {
                // If the id does not open as an Alignment, nothing is created and
                // _alignmentNameDic is not cleared.
                if (obj is Alignment)
                {
                    var mainAlignment = obj as Alignment;
                    // The main alignment is upgraded to write mode before offset alignments are
                    // derived from it below.
                    mainAlignment.UpgradeOpen();

                    //TransactionManagerを取得
                    using (Transaction tr = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        // A null style id ends the build with no offset alignment created and the
                        // transaction left uncommitted. A style left by an earlier import is reused.
                        var alignmentStyleId = civDoc.Styles.AlignmentStyles.Contains("Widening") ? civDoc.Styles.AlignmentStyles["Widening"] : civDoc.Styles.AlignmentStyles.Add("Widening");
                        if (alignmentStyleId == ObjectId.Null)
                        {
                            return;
                        }

                        if (_isBothSide)
                        {
                            foreach (var wideningData in wideningDataList)
                            {
                                //オフセットアライメントを作りまーす
                                var offsetAlignmentName = "Offset_Alignment-" + wideningData.GetSideString();
                                // The name passes through ReturnAlignmentName, so repeats of a
                                // side's name come out as the plain name, then the name with "1",
                                // then with "2". The offset distance is CallOffset from the
                                // widening data.
                                var createdAlignmentId = Alignment.CreateOffsetAlignment(this.ReturnAlignmentName(offsetAlignmentName), mainAlignment.ObjectId, wideningData.CallOffset, alignmentStyleId);
                                // IDs are appended to the caller's list in creation order,
                                // including the ones from earlier Build calls that the caller
                                // passes back in.
                                offsetAlignmentIDs.Add(createdAlignmentId);
                                var offsetAlignment = createdAlignmentId.GetObject(OpenMode.ForWrite) as Alignment;
                                var offsetAlignmentInfo = offsetAlignment.OffsetAlignmentInfo;

                                // GetThisRegion below finds the region added here by matching
                                // GetDistanceMakerStartStation exactly.
                                offsetAlignmentInfo.AddWidening(wideningData.GetDistanceMakerStartStation(), wideningData.GetDistanceMakerEndStation(), wideningData.WideningAmount);

                                offsetAlignment.Description = "拡幅タイプ=" + wideningData.Type;


                                var regions = GetThisRegion(wideningData, offsetAlignmentInfo.Regions);

                                //レジョンからオフセットアライメント設定
                                this.MakeWideningProp(offsetAlignment, regions, wideningData);


                                //最後にプロパティ作成
                                this.CreateWideningPset(offsetAlignment, propertySetDefinition, wideningData.Type);

                                // The region's stations are written again after the transitions
                                // and the property set are applied, so it ends at StartStaion and
                                // EndStation.
                                regions.StartStation = wideningData.StartStaion;
                                regions.EndStation = wideningData.EndStation;
                            }

                        }
                        else
                        {
                            //オフセットアライメントを作成
                            //（オフセットで左右同幅の場合はNULLが返ってくるので、ディファレンシャルで作っておく）
                            ObjectId createdAlignmentId = Alignment.CreateOffsetAlignment("Offset_Alignment-中央", mainAlignment.ObjectId, 0.00000001, alignmentStyleId);
                            // The one alignment sits almost on the main alignment. Every widening,
                            // left and right, is added to it in the loop below.
                            offsetAlignmentIDs.Add(createdAlignmentId);
                            var offsetAlignment = createdAlignmentId.GetObject(OpenMode.ForWrite) as Alignment;

                            var offsetAlignmentInfo = offsetAlignment.OffsetAlignmentInfo;

                            foreach (var distanceMaker in wideningDataList)
                            {

                                // Widenings are added to the same alignment in list order, so each
                                // GetThisRegion search sees all the regions added so far.
                                offsetAlignmentInfo.AddWidening(distanceMaker.GetDistanceMakerStartStation(), distanceMaker.GetDistanceMakerEndStation(), distanceMaker.WideningAmount);

                                // The description and the property value are overwritten on each
                                // pass, so the alignment keeps the Type of the last widening in
                                // the list.
                                offsetAlignment.Description = "拡幅タイプ=" + distanceMaker.Type;

                                var regions = GetThisRegion(distanceMaker, offsetAlignmentInfo.Regions);
                                //オフセットアライメント設定
                                this.MakeWideningProp(offsetAlignment, regions, distanceMaker);

                                //最後にプロパティ作成
                                this.CreateWideningPset(offsetAlignment, propertySetDefinition, distanceMaker.Type);

                                regions.StartStation = distanceMaker.StartStaion;
                                regions.EndStation = distanceMaker.EndStation;
                            }
                        }

                        // Commit is reached only after every widening has been processed. An
                        // exception skips it and is rethrown below.
                        tr.Commit();
                    }
                    // Clearing the counts lets names start again without a suffix on the next
                    // Build.
                    _alignmentNameDic.Clear();
                }

            }
        }
        catch (Exception)
        {

            // throw with no argument rethrows the exception with its original stack trace.
            throw;
        }
    }



    /// <summary>
    /// 拡幅アライメント名の修正を行う
    /// </summary>
    /// <param name="name"></param>
    /// <returns></returns>
    private string ReturnAlignmentName(string name)
    {


        //既に同じ名前がないかの照合


        //ある場合
        if (this._alignmentNameDic.ContainsKey(name))
        {
            // Example: three calls with the same name return it unchanged, then with "1" appended,
            // then with "2".
            this._alignmentNameDic[name] = this._alignmentNameDic[name] + 1;

            return name + this._alignmentNameDic[name].ToString();
        }
        else
        {
            // On first use the count starts at 0 and the name is returned as it is.
            this._alignmentNameDic.Add(name, 0);

            return name;
        }
    }

    /// <summary>
    /// 該当するエリアのみ取得
    /// </summary>
    /// <param name="widening"></param>
    /// <param name="alignmentRegionCollection"></param>
    /// <returns></returns>
    private AlignmentRegion GetThisRegion(Models.WideningData widening, AlignmentRegionCollection alignmentRegionCollection)
    {
        // Stations are compared with exact double equality. The first region that matches is
        // returned, and null is returned when none matches.
        foreach (AlignmentRegion item in alignmentRegionCollection)
        {
            if (item.StartStation == widening.GetDistanceMakerStartStation())
            {
                return item;
            }

        }
        return null;
    }



    /// <summary>
    /// Sets the region's stations, then configures its transitions in one of three cases. A
    /// widening that starts at the alignment start gets an exit transition only. One that ends at
    /// the alignment end gets an entry transition only, and the previous region's exit is
    /// shortened. Any other widening gets both.
    /// </summary>
    private void MakeWideningProp(Alignment offsetAlignment, AlignmentRegion region, Models.WideningData widening)
    {
        //まずリージョン自体の記述
        region.StartStation = widening.StartStaion;
        region.EndStation = widening.EndStation;

        // The start test comes first, so a widening that covers the whole alignment takes only
        // this branch.
        if (widening.GetDistanceMakerStartStation() == offsetAlignment.StartingStation)//始端のみ
        {
            region.ExitTransition.TransitionDescription.Length = widening.OutTransitionLength;

            //トランジションタイプを変更することで初めて変更が有効になるらしく、二回作ってる
            region.ExitTransition.TransitionType = TransitionType.Length;
            region.ExitTransition.TransitionType = TransitionType.Linear;

        }
        else if (widening.GetDistanceMakerEndStation() == offsetAlignment.EndingStation)//終端のみ
        {

            //前のリジョンのexitを小さく
            region.EntryTransition.PreviousRegion.ExitTransition.TransitionDescription.EndStation =
                region.EntryTransition.PreviousRegion.ExitTransition.TransitionDescription.EndStation - widening.InTransitionLength;

            // Example: a previous exit ending at 150 with InTransitionLength 20 is moved back to
            // 130, leaving room for this entry transition of length 20.
            region.EntryTransition.TransitionDescription.Length = widening.InTransitionLength;

            //トランジションタイプを変更することで初めて変更が有効になるらしく、二回作ってる
            region.EntryTransition.TransitionType = TransitionType.Length;
            region.EntryTransition.TransitionType = TransitionType.Linear;
        }
        else//その他
        {
            //ちょっと無理やり感あるけど、前のレジョンのexit短くするね
            region.EntryTransition.PreviousRegion.ExitTransition.TransitionDescription.EndStation =
                region.EntryTransition.PreviousRegion.ExitTransition.TransitionDescription.EndStation - widening.InTransitionLength;
            // Same shortening as the end-only branch, followed by both transition lengths.
            region.EntryTransition.TransitionDescription.Length = widening.InTransitionLength;
            region.ExitTransition.TransitionDescription.Length = widening.OutTransitionLength;

            //トランジションタイプを変更することで初めて変更が有効になるらしく、二回作ってる
            region.EntryTransition.TransitionType = TransitionType.Length;
            // Both transitions are switched to Length before either is switched to Linear.
            region.ExitTransition.TransitionType = TransitionType.Length;
            region.EntryTransition.TransitionType = TransitionType.Linear;
            region.ExitTransition.TransitionType = TransitionType.Linear;
        }
    }

    /// <summary>
    /// 拡幅始終端区間のデータリスト作る
    /// </summary>
    /// <param name="wideningLeftList"></param>
    /// <param name="wideningRightList"></param>
    /// <returns></returns>
    private List<Models.WideningData> MakeWideningData(List<String> wideningLeftList, List<String> wideningRightList,
        List<Models.CrossSectsForWideningData> crossSectsForWideningDataList)
    {

        List<Models.WideningData> wideningDataList = new List<Models.WideningData>();

        //1ブロックごとのリストを作るよ
        List<List<String>> wideningSplitLeftList = SplitOneWidening(wideningLeftList);
        List<List<String>> wideningSplitRightList = SplitOneWidening(wideningRightList);

        //左右リストをまわします
        foreach (var oneWidenningList in wideningSplitLeftList)
        {
            // Each block of entries from one side becomes one WideningData item for that side.
            wideningDataList.Add(new Models.WideningData(Models.WideningData.WideningSide.Left, oneWidenningList, crossSectsForWideningDataList));
        }

        foreach (var oneWidenningList in wideningSplitRightList)
        {
            wideningDataList.Add(new Models.WideningData(Models.WideningData.WideningSide.Right, oneWidenningList, crossSectsForWideningDataList));
        }

        return wideningDataList;
    }

    /// <summary>
    /// それぞれの拡幅のリストを分解する
    /// </summary>
    /// <param name="oneSideWideningList"></param>
    /// <returns></returns>
    private List<List<String>> SplitOneWidening(List<String> oneSideWideningList)
    {
        List<List<String>> dataList = new List<List<string>>();
        var isFirst = true;
        var isLast = false;
        List<String> tmpDataList = new List<String>();

        // A block opens at the first entry that has three space-separated tokens with a third
        // token other than "0"; entries before it are skipped. After that every entry is added. An
        // entry with a third token other than "0" sets isLast, and the entry after it is added and
        // then closes the block.
        foreach (var wideningdata in oneSideWideningList)
        {
            var wideningValueSplit = wideningdata.Split(' ');

            if (isFirst)
            {
                if (wideningValueSplit.Length == 3)
                {
                    if (wideningValueSplit[2] != "0")
                    {
                        tmpDataList.Add(wideningdata);
                        isFirst = false;
                    }
                }
            }
            else
            {
                tmpDataList.Add(wideningdata);


                if (isLast)
                {
                    isFirst = true;
                    isLast = false;

                    // Example: ["a b 0", "c d 2", "e f 0", "g h 2", "i j 0"] gives one block [c d
                    // 2, e f 0, g h 2, i j 0], and "a b 0" is skipped. A copy is stored so that
                    // emptying tmpDataList does not empty the stored block.
                    dataList.Add(new List<string>(tmpDataList));
                    tmpDataList.RemoveRange(0, tmpDataList.Count);
                }

                if (wideningValueSplit.Length == 3)
                {
                    if (wideningValueSplit[2] != "0")
                    {
                        isLast = true;
                    }
                }

            }
        }


        // A block that is still open when the list ends is not included.
        return dataList;
    }

    /// <summary>
    /// 拡幅データ全体を左右分割
    /// </summary>
    /// <param name="wideningList"></param>
    /// <param name="wideningLeftList"></param>
    /// <param name="wideningRightList"></param>
    private void MakeWideningList(List<Object> wideningList, ref List<String> wideningLeftList, ref List<String> wideningRightList)
    {

        // Items that are not XElement are ignored.
        foreach (var widenings in wideningList)
        {
            if (widenings is XElement)
            {
                foreach (XElement widening in (widenings as XElement).Elements())
                {
                    //拡幅：左側(widthLeftValue)
                    if (widening.FirstAttribute.Value == "widthLeftValue")
                    {
                        wideningLeftList.Add(widening.LastAttribute.Value);
                    }
                    //拡幅：左側以外(widthRightValue)
                    else
                    {
                        //始点, 終点, 幅員量の３パターンのみ↓
                        wideningRightList.Add(widening.LastAttribute.Value);
                    }
                }
            }
        }

    }

    /// <summary>
    /// 拡幅用プロプロ作るやつ
    /// </summary>
    /// <param name="propertyDefinitionList"></param>
    /// <returns></returns>
    private PropertySetDefinition CreateWideningPsetDefinition(List<PropertyDefinition> propertyDefinitionList)
    {
        var doc = Application.DocumentManager.MdiActiveDocument;
        var db = doc.Database;
        var propertySetDefinition = new PropertySetDefinition();

        //拡幅のプロパティ作るよ
        propertyDefinitionList.Add(Util.CreatePropertyDefinition(db, "[Alignment::WideningType]", "拡幅タイプ", DataType.Text));

        // This definition name must match the name checked in CreateWideningPset, or no widening
        // value is ever written.
        return Util.CreatePsetDefinition(doc, "LandXMLの属性 [Widening]", "", "AeccDbAlignment", propertyDefinitionList);
    }

    private void CreateWideningPset(Alignment offsetAlignment, PropertySetDefinition propertySetDefinition, string wideningType)
    {
        var doc = Application.DocumentManager.MdiActiveDocument;
        var db = doc.Database;

        //プロパセット関係
        var objectIdList = new ObjectIdCollection();
        objectIdList.Add(offsetAlignment.ObjectId);

        //プロパセットをオブジェクトに適用
        Util.AssignPropertySetToObjects(doc, propertySetDefinition, objectIdList);

        //拡幅属性をそれぞれのオフセットアラインメントの中に突っ込んだるぞ
        //トランザクション開始
        using (Transaction trans = db.TransactionManager.StartTransaction())
        {
            if (offsetAlignment != null)
            {
                //拡幅用のデータ
                var values = new Dictionary<string, Object>();

                //propertySetDefinition.Name  "道路中心線の属性"にしないと「LandXML属性」ブロックに属性が記録されてしまう
                values.Add("[Alignment::WideningType]", wideningType);

                //改めてトランザクション
                using (var transaction = offsetAlignment.ObjectId.Database.TransactionManager.StartTransaction())
                {
                    var dBObject = transaction.GetObject(offsetAlignment.ObjectId, OpenMode.ForRead);
                    ObjectIdCollection objectIds = null;
                    try
                    {
                        // If GetPropertySets throws, the exception is discarded and objectIds
                        // stays null, so no value is written but the transaction still commits.
                        objectIds = PropertyDataServices.GetPropertySets(dBObject);
                    }
                    catch
                    {

                    }
                    if (objectIds != null)
                    {
                        //存在するプロパルを走査するんや
                        foreach (ObjectId id in objectIds)
                        {
                            PropertySet propertySet = (PropertySet)transaction.GetObject(id, OpenMode.ForWrite);
                            //拡幅の属性ブロックを見つけたら値セットする
                            if (propertySet.PropertySetDefinitionName == "LandXMLの属性 [Widening]")
                            {
                                // Only the first property set with the widening definition name is
                                // updated.
                                Util.SetPropertySetValues(propertySet, values);
                                break;
                            }
                        }

                    }
                    transaction.Commit();
                }


                trans.Commit();
            }
        }

    }

    /// <summary>
    /// 拡幅量を求める
    /// </summary>
    /// <param name="classification"></param>
    public string GetWideningOffSet(string classification)
    {
        //道路の構造に関する技術的基準①
        //立差・全高を除く限界長さ=2.0
        //第1種第2級 車線幅員3.5
        var wideningAmount = "";

        // Matching is exact. Any other classification, including one written differently, gives
        // "3.00". Example: "第3種第4級" returns "2.75".
        switch (classification)
        {
            case "第1種第1級":
                wideningAmount = "3.50";
                break;
            case "第1種第2級":
                wideningAmount = "3.50";
                break;
            case "第1種第3級":
                wideningAmount = "3.50";
                break;
            case "第1種第4級":
                wideningAmount = "3.25";
                break;
            case "第2種第1級":
                wideningAmount = "3.50";
                break;
            case "第2種第2級":
                wideningAmount = "3.25";
                break;
            case "第3種第1級":
                wideningAmount = "3.50";
                break;
            case "第3種第2級":
                wideningAmount = "3.25";
                break;
            case "第3種第3級":
                wideningAmount = "3.00";
                break;
            case "第3種第4級":
                wideningAmount = "2.75";
                break;
            case "第4種第1級":
                wideningAmount = "3.25";
                break;
            case "第4種第2級":
                wideningAmount = "3.00";
                break;
            case "第4種第3級":
                wideningAmount = "3.00";
                break;
            default:
                wideningAmount = "3.00";
                break;
        }

        return wideningAmount;

    }

}
