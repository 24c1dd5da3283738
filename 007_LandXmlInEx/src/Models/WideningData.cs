/*
 * Turns widening rows and cross sections into one widening description for one side. Each row is
 * space-separated text: a station, a widening amount, and an optional third field that marks the
 * row and carries the type. The constructor first pairs row stations with cross-section names and
 * stores the pairs for the station getters. It then takes the offset of the first paired cross
 * section, the largest amount and the type. Finally it scans the marked rows for the start and end
 * stations and the transition lengths.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace LandXmlInEx.Models
{
    public class WideningData
    {
        public enum WideningSide
        {
            Left, //0
            Right //1
        }

        public enum WideningType
        {
            NoChange = 0,
            PrimaryWidening = 1,
            StraightLineWidening = 2,
            HigherOrderWideningFirst = 3,
            HigherOrderWideningSecond = 4,
        }

        public string Type { get; private set; } = "0";
        public WideningSide Side { get; private set; }
        public double WideningAmount { get; private set; }
        public double CallOffset { get; private set; }
        public double StartStaion { get; private set; }
        public double EndStation { get; private set; }
        public double InTransitionLength { get; private set; }
        public double OutTransitionLength { get; private set; }

        /// <summary>
        /// Maps a row's station text, exactly as written, to the cross-section name found for it.
        /// MakeDistanceMakerLengthDic replaces it as a whole.
        /// </summary>
        Dictionary<string, string> DistanceMarkerLengthDic = new Dictionary<string, string>();

        public WideningData(WideningSide side, List<string> wideningList, List<CrossSectsForWideningData> crossSectsForWideningDataList)
        {
            var wideningDic = MakeDistanceMakerLengthDic(wideningList, crossSectsForWideningDataList);
            double callOffset = 0.0;
            // The offset comes from the cross section named by the first pair. No pair at all
            // makes First throw InvalidOperationException. A name with no matching cross section
            // makes CallOffset dereference null. Unparsable offset text leaves 0.
            double.TryParse(crossSectsForWideningDataList.Where(crossData => crossData.CrossName == wideningDic.First().Value).FirstOrDefault().CallOffset, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out callOffset);
            double wideningAmount = 0.0;
            string wideningType = "";
            GetWideningAmountAndWideningType(wideningList, out wideningAmount, out wideningType);


            Side = side;
            WideningAmount = wideningAmount;
            // The sign comes from the side, not from the text: an offset of "-3.5" gives 3.5 on
            // the right and -3.5 on the left.
            if (Side == WideningSide.Left)
            {
                CallOffset = -(System.Math.Abs(callOffset));
            }
            else
            {
                CallOffset = System.Math.Abs(callOffset);
            }
            Type = wideningType;
            SetStartAndEndStation(wideningList);
        }

        /// <summary>
        /// Walks the rows as a small state machine. A marked row arms m_diff, and the next row
        /// becomes StartStaion, with InTransitionLength set to its distance from the marked row.
        /// The next marked row becomes EndStation, and the row after it gives OutTransitionLength
        /// and ends the loop. Example: "100 0.0 1", "120 0.5", "150 0.5 1", "170 0.0" give
        /// InTransitionLength 20, StartStaion 120, EndStation 150 and OutTransitionLength 20. Any
        /// value the walk never reaches stays 0.
        /// </summary>
        private void SetStartAndEndStation(List<string> wideningList)
        {
            double sta = 0.0;
            double prevSta = 0.0;
            bool m_diff = false;
            bool isStart = false;
            foreach (var wideningData in wideningList)
            {
                var data = wideningData.Split(' ');
                double.TryParse(data[0], NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out sta);
                double mi = prevSta - sta;
                mi = Math.Abs(mi);

                if (m_diff)
                {
                    if (isStart)
                    {
                        OutTransitionLength = mi;
                        break;
                    }
                    InTransitionLength = mi;
                    m_diff = false;
                    isStart = true;
                    StartStaion = sta;
                }
                else if (data.Length == 3)//特記事項あり
                {
                    // Reached only for rows with exactly three fields that do not directly follow
                    // an armed row. The row right after a marked one is consumed by the branch
                    // above, whatever its field count.
                    if (isStart)
                    {
                        m_diff = true;
                        EndStation = sta;
                    }
                    else
                    {
                        m_diff = true;
                    }
                }
                prevSta = sta;
            }
        }

        /// <summary>
        /// The amount is read from the second field of every row, with unparsable text counted as
        /// 0. The type is read from the third field where one exists. After sorting, the amount is
        /// the largest value and the type is the first in default string order; the example rows
        /// above give 0.5 and "1". A row with no second field throws IndexOutOfRangeException. If
        /// no row has a third field, typeList[0] throws.
        /// </summary>
        private void GetWideningAmountAndWideningType(List<string> wideningList, out double wideningAmount, out string wideningType)
        {
            List<double> list = new List<double>();
            List<string> typeList = new List<string>();
            foreach (var wideningData in wideningList)
            {
                var data = wideningData.Split(' ');
                double wideS = 0.0;
                double.TryParse(data[1], NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out wideS);
                list.Add(wideS);
                if (data.Length > 2)
                    typeList.Add(data[2]);
            }

            list.Sort();
            typeList.Sort();
            wideningAmount = list[list.Count - 1];
            wideningType = typeList[0];
        }

        /// <summary>
        /// Keys each cross section by its station floored to four decimals and keeps the first name
        /// for a repeated key. Each row's station is then looked up floored to four decimals and,
        /// failing that, to three. Example: cross station "120.123" gives the key "120.123"; row
        /// "120.12349" floors to "120.1234", misses, then floors to "120.123" and matches.
        /// Unmatched rows are left out, and two rows with the same station text make Add throw
        /// ArgumentException.
        /// </summary>
        private Dictionary<string, string> MakeDistanceMakerLengthDic(List<string> wideningList, List<CrossSectsForWideningData> crossSectForWideningDataList)
        {
            Dictionary<string, string> crossNameDic = new Dictionary<string, string>();
            foreach (var crossData in crossSectForWideningDataList)
            {
                double inputsta = 0.0;
                double.TryParse(crossData.CrossSta, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out inputsta);
                double floorsta = Math.Floor(inputsta * 10000) / 10000;
                if (!crossNameDic.ContainsKey(floorsta.ToString()))
                {
                    crossNameDic.Add(floorsta.ToString(), crossData.CrossName);
                }
            }
            Dictionary<string, string> pairDic = new Dictionary<string, string>();
            foreach (var wData in wideningList)
            {
                var data = wData.Split(' ');
                double sta = 0.0;
                double.TryParse(data[0], NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out sta);

                string floorsta = "";
                double d_4 = Math.Floor(sta * 10000) / 10000;
                floorsta = d_4.ToString();
                double d_3 = Math.Floor(sta * 1000) / 1000;
                string floorsta_3 = d_3.ToString();

                if (crossNameDic.ContainsKey(floorsta))
                {
                    pairDic.Add(data[0], crossNameDic[floorsta]);
                }
                else if (crossNameDic.ContainsKey(floorsta_3))
                {
                    pairDic.Add(data[0], crossNameDic[floorsta_3]);
                }
            }
            DistanceMarkerLengthDic = pairDic;
            return pairDic;

        }

        private string GetDistanceMakerStr(string length)
        {
            // Throws KeyNotFoundException unless length is a row's station text exactly as it
            // appeared in the widening list.
            return DistanceMarkerLengthDic[length];
        }

        public double GetDistanceMakerStartStation()
        {
            double sta = 0.0;
            // Parses the first paired row's station back to a number. An empty dictionary makes
            // First throw InvalidOperationException.
            double.TryParse(DistanceMarkerLengthDic.First().Key, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out sta);
            return sta;
        }

        public double GetDistanceMakerEndStation()
        {
            double sta = 0.0;
            // Works like the start getter but uses the last paired row. These stations can differ
            // from StartStaion and EndStation, which come from the marked rows.
            double.TryParse(DistanceMarkerLengthDic.Last().Key, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out sta);
            return sta;
        }

        public string GetSideString()
        {
            if (Side == WideningSide.Left)
                return "左";
            else
                return "右";
        }
    }
}
