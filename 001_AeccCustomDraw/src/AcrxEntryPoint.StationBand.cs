/*
 * Draws a band of station marks for a Civil 3D profile view through the overrule's WorldDraw. The
 * band's height, layer and styles come from helper methods on the shared AcrxEntryPoint instance.
 * The view's start and end stations are converted through the parent alignment's station
 * equations. The band origin is then placed either from the view's start station or by drawing the
 * band frame. Each station record from getAllStation that falls inside the view gets two short
 * ticks and a vertical label.
 */
using System;
using System.Runtime.CompilerServices;    // MethodImpl attribute
using System.Runtime.InteropServices;    // DllImport attribute
using System.Collections;    // For using IEnumerator
using System.Collections.Generic;    // For using Collections. Generic.List
using Microsoft.Win32;    // For using RegistryKey

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Interop;    // For AutoCAD COM Interop calls
using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AECC.Interop.Land;
using Autodesk.AECC.Interop.UiLand;

namespace AeccCustomDraw
{
    public partial class AcrxEntryPoint : DrawableOverrule
    {
        private static void drawsokuten(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            IAeccProfileView pv = profileView;
            // Station equations belong to the profile view's parent alignment and are passed by
            // ref to the back-station helpers below.
            IAeccStationEquations sta_eq = pv.Parent.StationEquations;
            double StaStart, StaEnd;

            double bandheight = acrxEntryPoint.bandx / 2.0;
            var varOBand = varOriginBand;

            var band = pv.BandSet.Item(nBandIndex);

            double bh1 = 0.0;
            bh1 = band.BandStyle.Height;
            // Replaces the starting value with the band style's height converted by processunits.
            bandheight = acrxEntryPoint.processunits(bh1);

            //	変数の初期化
            IAeccDisplayStyle Gline = null;
            IAeccDisplayStyle Eline = null;
            IAeccDisplayStyle Cline = null;
            IAeccBandTitleStyle title = null;
            IAeccProfile prof = null;
            IAeccProfile prof1 = null;
            //	帯情報
            acrxEntryPoint.getBandCommonStyle(profileView, nBandIndex, ref Gline, ref Eline, ref Cline, ref title, ref titletxt, ref prof, ref prof1);
            string titleStr = string.Empty;


            // 帯のレイヤを使用
            string layername1 = Cline.Layer;
            StaStart = pv.StationStart;
            StaEnd = pv.StationEnd;
            acrxEntryPoint.getBackSta(StaEnd, ref sta_eq, false);
            acrxEntryPoint.getBackSta1(StaStart, ref sta_eq, false);

            // The view limits are converted here so the range test in the loop compares against
            // these values rather than the raw view stations.
            StaStart = acrxEntryPoint.getBackSta1(StaStart, ref sta_eq);
            StaEnd = acrxEntryPoint.getBackSta(StaEnd, ref sta_eq);


            // 別処理
            if (Is2009)
            {
                double dexX, dexY;
                object ret;
                // Only X is taken from the view at StaStart and elevation 0. The band keeps its
                // own Y and Z, so StaStart lands on the band's left edge.
                profileView.FindXYAtStationAndElevation(StaStart, 0.0, out dexX, out dexY, out ret);
                Point3d p = new Point3d(dexX, varOBand.Y, varOBand.Z);
                varOBand = p;
            }
            else
            {
                // DrawObiFrame draws the frame for all band items and may move varOBand, since it
                // is passed by ref.
                acrxEntryPoint.DrawObiFrame(profileView, nBandIndex, ref varOBand, wd, (int)ObiItem.obiAll);
            }
           // 256 is the AutoCAD colour index for ByLayer. It stays unless getBandStyle supplies
           // another colour.
           int bandcolor = 256;
            double bandtxtheight = acrxEntryPoint.bandtxtheight;
            string timeformat = acrxEntryPoint.dbstrForm;

            acrxEntryPoint.getBandStyle(profileView, "profiledata", acrxEntryPoint.bandName, ref bandcolor, ref bandtxtheight, ref timeformat);

            // Written back to the shared instance so later calls on it see the style's text height
            // and format.
            acrxEntryPoint.bandtxtheight = bandtxtheight;
            acrxEntryPoint.dbstrForm = timeformat;

            List<double> nval = new List<double>();
            List<double> lperf = new List<double>();
            List<STAPRO> proval = new List<STAPRO>();
            acrxEntryPoint.getAllStation(profileView, prof, prof1, ref nval, ref lperf, ref proval);
            for (int i = 0; i < proval.Count; i++)
            {

                // The range is inclusive, so records exactly at the view's start or end station
                // are drawn.
                if (proval[i].oldval >= StaStart && proval[i].oldval <= StaEnd)
                {
                    double newval = 0.0;
                    string pointide = string.Empty;


                    newval = proval[i].newval;

                    pointide = acrxEntryPoint.sokudenbandview(newval);
                    // X is the offset from StaStart at one drawing unit per station unit. With
                    // StaStart 100, oldval 150 and origin X 20, x is 70. The top tick runs down
                    // from the band's top by BandTextOffset: with height 10 and offset 2 it spans
                    // Y+10 to Y+8.
                    Point3d LtStart = new Point3d(proval[i].oldval - StaStart + varOBand.X, bandheight + varOBand.Y, 0.0);
                    Point3d LtEnd = new Point3d(proval[i].oldval - StaStart + varOBand.X, bandheight - acrxEntryPoint.BandTextOffset + varOBand.Y, 0.0);

                    Point3d LtsubStart = new Point3d(proval[i].oldval - StaStart + varOBand.X, 0.0 + varOBand.Y, 0.0);
                    // The bottom tick mirrors the top one, rising from the band's base by
                    // BandTextOffset.
                    Point3d LtsubEnd = new Point3d(proval[i].oldval - StaStart + varOBand.X, 0 + acrxEntryPoint.BandTextOffset + varOBand.Y, 0.0);

                    // ブロック座標に線を記入
                    Line Lt = new Line(LtStart, LtEnd);
                    Line subLt = new Line(LtsubStart, LtsubEnd);
                    Lt.ColorIndex = bandcolor;
                    subLt.ColorIndex = bandcolor;
                    //数字
                    Point3d nuStr = new Point3d(proval[i].oldval - StaStart + varOBand.X, bandheight / 2.0 + varOBand.Y, 0.0);
                    MText MuTxt = new MText();    //指定高さのMTextオブジェクトの作成
                    MuTxt.ColorIndex = bandcolor;
                    MuTxt.Contents = pointide;
                    // The location is at half the band height, for example Y+5 for height 10.
                    // MiddleCenter attachment centres the rotated label on the station line.
                    MuTxt.Location = nuStr;
                    // 垂直方向に配置するため
                    MuTxt.Rotation = Math.PI / 2.0;
                    MuTxt.TextHeight = acrxEntryPoint.bandtxtheight;
                    MuTxt.Attachment = AttachmentPoint.MiddleCenter;

                    // 帯のレイヤに変更
                    Lt.Layer = layername1;
                    subLt.Layer = layername1;
                    MuTxt.Layer = layername1;

                    // The entities are only drawn through WorldDraw and never added to the
                    // database, so they are disposed right after drawing.
                    wd.Geometry.Draw(Lt);
                    wd.Geometry.Draw(subLt);

                    wd.Geometry.Draw(MuTxt);
                    Lt.Dispose();
                    subLt.Dispose();
                    MuTxt.Dispose();
                }//3
            }//for
        }//2
    }
}
