/*
 * Sets the active Civil 3D drawing's coordinate system code from a datum name and a coordinate
 * system name. Build joins the two values with an underscore and looks the result up in a fixed
 * table. A key the table lacks, or a null argument, leaves the setting untouched.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using System.Collections.Generic;

namespace LandXmlInEx.Builder
{
    public class CoordinateSystemBuilder : Builder<CoordinateSystemBuilder>
    {
        public void Build(DBProvider provider, object horizontalDatum, object horizontalCoordinateSystemName)
        {
            // The table is rebuilt on every call. Keys are the datum, an underscore, then the
            // system name as given; values are the codes written to the unit zone settings. A
            // repeated key would make Dictionary.Add throw before any lookup.
            var d = new Dictionary<string, string>();
            d.Add("JGD2000_1(X,Y)", "JGD2K-01-7P");
            d.Add("JGD2000_2(X,Y)", "JGD2K-02-7P");
            d.Add("JGD2000_3(X,Y)", "JGD2K-03-7P");
            d.Add("JGD2000_4(X,Y)", "JGD2K-04-7P");
            d.Add("JGD2000_5(X,Y)", "JGD2K-05-7P");
            d.Add("JGD2000_6(X,Y)", "JGD2K-06-7P");
            d.Add("JGD2000_7(X,Y)", "JGD2K-07-7P");
            d.Add("JGD2000_8(X,Y)", "JGD2K-08-7P");
            d.Add("JGD2000_9(X,Y)", "JGD2K-09-7P");
            d.Add("JGD2000_10(X,Y)", "JGD2K-10-7P");
            d.Add("JGD2000_11(X,Y)", "JGD2K-11-7P");
            d.Add("JGD2000_12(X,Y)", "JGD2K-12-7P");
            d.Add("JGD2000_13(X,Y)", "JGD2K-13-7P");
            d.Add("JGD2000_14(X,Y)", "JGD2K-14-7P");
            d.Add("JGD2000_15(X,Y)", "JGD2K-15-7P");
            d.Add("JGD2000_16(X,Y)", "JGD2K-16-7P");
            d.Add("JGD2000_17(X,Y)", "JGD2K-17-7P");
            d.Add("JGD2000_18(X,Y)", "JGD2K-18-7P-C");
            d.Add("JGD2000_19(X,Y)", "JGD2K-19-7P");
            d.Add("JGD2011_1(X,Y)", "JGD2011-01");
            d.Add("JGD2011_2(X,Y)", "JGD2011-02");
            d.Add("JGD2011_3(X,Y)", "JGD2011-03");
            d.Add("JGD2011_4(X,Y)", "JGD2011-04");
            d.Add("JGD2011_5(X,Y)", "JGD2011-05");
            // The codes follow no single pattern: entries 6 to 8 of JGD2011 and JGD2024, and entry
            // 18 of JGD2000 and TD, carry extra endings. Each code has to be copied exactly rather
            // than built from the zone number.
            d.Add("JGD2011_6(X,Y)", "JGD2011-06-ITRF94");
            d.Add("JGD2011_7(X,Y)", "JGD2011-07-ITRF08");
            d.Add("JGD2011_8(X,Y)", "JGD2011-08-ITRF08");
            d.Add("JGD2011_9(X,Y)", "JGD2011-09");
            d.Add("JGD2011_10(X,Y)", "JGD2011-10");
            d.Add("JGD2011_11(X,Y)", "JGD2011-11");
            d.Add("JGD2011_12(X,Y)", "JGD2011-12");
            d.Add("JGD2011_13(X,Y)", "JGD2011-13");
            d.Add("JGD2011_14(X,Y)", "JGD2011-14");
            d.Add("JGD2011_15(X,Y)", "JGD2011-15");
            d.Add("JGD2011_16(X,Y)", "JGD2011-16");
            d.Add("JGD2011_17(X,Y)", "JGD2011-17");
            d.Add("JGD2011_18(X,Y)", "JGD2011-18");
            d.Add("JGD2011_19(X,Y)", "JGD2011-19");
            d.Add("JGD2024_1(X,Y)", "JGD2024-01");
            d.Add("JGD2024_2(X,Y)", "JGD2024-02");
            d.Add("JGD2024_3(X,Y)", "JGD2024-03");
            d.Add("JGD2024_4(X,Y)", "JGD2024-04");
            d.Add("JGD2024_5(X,Y)", "JGD2024-05");
            d.Add("JGD2024_6(X,Y)", "JGD2024-06-ITRF94");
            d.Add("JGD2024_7(X,Y)", "JGD2024-07-ITRF08");
            d.Add("JGD2024_8(X,Y)", "JGD2024-08-ITRF08");
            d.Add("JGD2024_9(X,Y)", "JGD2024-09");
            d.Add("JGD2024_10(X,Y)", "JGD2024-10");
            d.Add("JGD2024_11(X,Y)", "JGD2024-11");
            d.Add("JGD2024_12(X,Y)", "JGD2024-12");
            d.Add("JGD2024_13(X,Y)", "JGD2024-13");
            d.Add("JGD2024_14(X,Y)", "JGD2024-14");
            d.Add("JGD2024_15(X,Y)", "JGD2024-15");
            d.Add("JGD2024_16(X,Y)", "JGD2024-16");
            d.Add("JGD2024_17(X,Y)", "JGD2024-17");
            d.Add("JGD2024_18(X,Y)", "JGD2024-18");
            d.Add("JGD2024_19(X,Y)", "JGD2024-19");
            d.Add("TD_1(X,Y)", "JPNGSI01-7");
            d.Add("TD_2(X,Y)", "JPNGSI02-7");
            d.Add("TD_3(X,Y)", "JPNGSI03-7");
            d.Add("TD_4(X,Y)", "JPNGSI04-7");
            d.Add("TD_5(X,Y)", "JPNGSI05-7");
            d.Add("TD_6(X,Y)", "JPNGSI06-7");
            d.Add("TD_7(X,Y)", "JPNGSI07-7");
            d.Add("TD_8(X,Y)", "JPNGSI08-7");
            d.Add("TD_9(X,Y)", "JPNGSI09-7");
            d.Add("TD_10(X,Y)", "JPNGSI10-7");
            d.Add("TD_11(X,Y)", "JPNGSI11-7");
            d.Add("TD_12(X,Y)", "JPNGSI12-7");
            d.Add("TD_13(X,Y)", "JPNGSI13-7");
            d.Add("TD_14(X,Y)", "JPNGSI14-7");
            d.Add("TD_15(X,Y)", "JPNGSI15-7");
            d.Add("TD_16(X,Y)", "JPNGSI16-7");
            d.Add("TD_17(X,Y)", "JPNGSI17-7");
            d.Add("TD_18(X,Y)", "JPNGSI18-7-C");
            d.Add("TD_19(X,Y)", "JPNGSI19-7");

            // This check runs only after the table is filled, so a null argument still pays for
            // building it but changes nothing.
            if (horizontalDatum is null || horizontalCoordinateSystemName is null)
            {
                return;
            }
            // Example: values reading JGD2011 and 3(X,Y) give the key JGD2011_3(X,Y), which maps
            // to JGD2011-03. The lookup uses the dictionary's default comparer, so case must
            // match.
            string key = getValue(horizontalDatum) + "_" + getValue(horizontalCoordinateSystemName);

            if (d.ContainsKey(key))
            {
                // Any failure while assigning the code is swallowed, with no message.
                try
                {
                    CivilApplication.ActiveDocument.Settings.DrawingSettings.UnitZoneSettings.CoordinateSystemCode = d[key];
                }
                catch
                {
                }
            }
        }
    }
}
