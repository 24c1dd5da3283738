/*
 * Draws profile-view data bands as custom graphics through a WorldDraw: one band labels station
 * values, one labels the elevation of the band profile of existing-ground type, one labels the
 * elevation of the finished-ground profile, and drawkiridotaka stops after the frame and style
 * step. Each method follows the same path. It reads the band height, takes the grid layer and the
 * band's two profiles from getBandCommonStyle, and turns the view's start and end stations through
 * getBackSta1 and getBackSta. It then fixes the band origin and loads color, text height and
 * number format with getBandStyle. Stations come from getAllStation as STAPRO entries, and each
 * in-range one gets two tick lines and, where applicable, a vertical MText label. Text height and
 * format are written back to the shared AcrxEntryPoint instance, so later bands start from these
 * values.
 */
using System;
using System.Collections.Generic;
using Autodesk.AECC.Interop.Land;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;

namespace AeccCustomDraw
{
    public partial class AcrxEntryPoint : DrawableOverrule
    {
        /// <summary>
        /// 距離ラベルの表示
        /// </summary>
        /// <param name="viewMode"></param>
        /// <param name="profileView"></param>
        /// <param name="nBandIndex"></param>
        /// <param name="varOriginBand"></param>
        /// <param name="titletxt"></param>
        /// <param name="Is2009"></param>
        /// <param name="wd"></param>
        /// <param name="acrxEntryPoint"></param>
        private static void drawruikakyori(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            // Labels every station from getAllStation that falls inside the view with the station
            // value itself, formatted with the shared dbstrForm; stations are read from each
            // STAPRO entry's oldval.
            IAeccProfileView m_profileView = profileView;
            // Station equations come from the parent alignment and are passed by ref to the
            // station conversions below.
            IAeccStationEquations m_se = ((IAeccAlignment)m_profileView.Parent).StationEquations;
            double m_pvSta_start;
            double m_pvSta_end;
            // The value from bandx is replaced a few lines down by the band style height run
            // through processunits, so that height sets every Y position in the band.
            double m_band_length = (acrxEntryPoint.bandx) / 2;
            Point3d m_profileViewOrigin = varOriginBand;//プロファイルビューの左下
            // The band is fetched as dynamic from the view's band set by nBandIndex, and its
            // BandStyle is cast to read Height.
            dynamic m_bandInspect = ((IAeccProfileViewBandSet)m_profileView.BandSet).Item(nBandIndex);
            double bandheight = 0.0;
            bandheight = ((IAeccBandStyle)(m_bandInspect).BandStyle).Height;
            m_band_length = acrxEntryPoint.processunits(bandheight);

            IAeccDisplayStyle pDispStyle_profilelabel = null;
            IAeccDisplayStyle pDispStyle_profile = null;
            IAeccDisplayStyle pDispStyle_grid = null;
            IAeccBandTitleStyle pBandTitleStyle = null;
            IAeccProfile pProfile2d_existing = null;
            IAeccProfile pProfile2d_design = null;
            // Fills the grid display style, the title style and the two profiles assigned to this
            // band; titletxt is passed by ref and may be replaced.
            acrxEntryPoint.getBandCommonStyle(profileView, nBandIndex, ref pDispStyle_profilelabel, ref pDispStyle_profile, ref pDispStyle_grid, ref pBandTitleStyle, ref titletxt, ref pProfile2d_existing, ref pProfile2d_design);

            // Every line and label goes on the grid display style's layer, so getBandCommonStyle
            // must set pDispStyle_grid before this point.
            var layer = pDispStyle_grid.Layer;


            m_pvSta_start = m_profileView.StationStart;
            m_pvSta_end = m_profileView.StationEnd;
            // These two calls pass false and their return values are not kept; the filtering range
            // comes only from the two calls that follow.
            acrxEntryPoint.getBackSta(m_pvSta_end, ref m_se, false);
            acrxEntryPoint.getBackSta1(m_pvSta_start, ref m_se, false);
            // The start goes through getBackSta1 and the end through getBackSta; the resulting
            // pair bounds which stations are drawn, inclusive at both ends.
            m_pvSta_start = acrxEntryPoint.getBackSta1(m_pvSta_start, ref m_se);
            m_pvSta_end = acrxEntryPoint.getBackSta(m_pvSta_end, ref m_se);
            // With Is2009 the origin X is taken from the view position of the start station at
            // elevation 0, keeping the given Y and Z; otherwise DrawObiFrame draws the band frame
            // and may move the origin by ref.
            if (Is2009)
            {
                double xx;
                double yy;
                object misc = new object();
                profileView.FindXYAtStationAndElevation(m_pvSta_start, 0, out xx, out yy, out misc);
                m_profileViewOrigin = new Point3d(xx, m_profileViewOrigin.Y, m_profileViewOrigin.Z);
            }
            else
            {
                acrxEntryPoint.DrawObiFrame(profileView, nBandIndex, ref m_profileViewOrigin, wd, (int)ObiItem.obiAll);
            }


            // 256 is the AutoCAD ByLayer color index and is kept unless getBandStyle supplies
            // another color.
            int bandstyleColor = 256;
            double bandstyletxtHeight = acrxEntryPoint.bandtxtheight;
            string bandstyleformat = acrxEntryPoint.dbstrForm;
            // The defaults passed in are the instance's current text height and format, so if
            // getBandStyle leaves them unchanged, this band reuses whatever the previous band set.
            acrxEntryPoint.getBandStyle(profileView, "profiledata", acrxEntryPoint.bandName, ref bandstyleColor, ref bandstyletxtHeight, ref bandstyleformat);
            // Writing these back to the instance makes them the starting values for the next band
            // drawn.
            acrxEntryPoint.bandtxtheight = bandstyletxtHeight;
            acrxEntryPoint.dbstrForm = bandstyleformat;
            List<double> stationList = new List<double>();
            List<double> elevationList = new List<double>();
            List<STAPRO> STAPROList = new List<STAPRO>();
            //整数円単位の断面ステーション取得
            acrxEntryPoint.getAllStation(profileView, pProfile2d_existing, pProfile2d_design, ref stationList, ref elevationList, ref STAPROList);
            // Each in-range entry draws one tick pair and one label; entries outside the view's
            // station range are skipped.
            for (int pointCounter = 0; pointCounter < STAPROList.Count; ++pointCounter)
            {
                double sta = STAPROList[pointCounter].oldval;
                if (sta < m_pvSta_start || sta > m_pvSta_end)
                {
                    continue;
                }
                // dbstrForm is used as a composite format string applied to the station number.
                string strSta = string.Format(acrxEntryPoint.dbstrForm, sta);
                // X is station minus view start plus origin X, one station unit per drawing unit:
                // with start 100, origin X 50 and station 120, all points sit at X 70. The pt1 to
                // pt2 tick hangs down from the band top by BandTextOffset.
                Point3d pt1 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, m_band_length + m_profileViewOrigin.Y, 0.0);
                Point3d pt2 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, m_band_length - acrxEntryPoint.BandTextOffset + m_profileViewOrigin.Y, 0.0);
                // The pt3 to pt4 tick rises from the band bottom by the same offset, leaving the
                // middle free for the text.
                Point3d pt3 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, 0.0 + m_profileViewOrigin.Y, 0.0);
                Point3d pt4 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, acrxEntryPoint.BandTextOffset + m_profileViewOrigin.Y, 0.0);
                var line1 = new Autodesk.AutoCAD.DatabaseServices.Line(pt1, pt2);
                var line2 = new Autodesk.AutoCAD.DatabaseServices.Line(pt3, pt4);
                // The label anchor is the band's vertical midpoint, and MiddleCenter attachment
                // centers the text on it.
                Point3d pt = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, m_band_length / 2 + m_profileViewOrigin.Y, 0.0);
                MText dText = new MText();
                dText.ColorIndex = (ushort)bandstyleColor;
                dText.Contents = strSta;
                dText.Location = pt;
                // π/2 radians turns the text so it reads vertically along the tick.
                dText.Rotation = 1.5707963267948966;
                dText.TextHeight = acrxEntryPoint.bandtxtheight;
                dText.Attachment = AttachmentPoint.MiddleCenter;

                line1.Layer = layer;
                line2.Layer = layer;
                line1.ColorIndex = bandstyleColor;
                line2.ColorIndex = bandstyleColor;
                dText.Layer = layer;
                // The entities are only passed to the WorldDraw geometry; nothing here adds them
                // to a database.
                wd.Geometry.Draw(line1);
                wd.Geometry.Draw(line2);
                wd.Geometry.Draw(dText);

            }
 
        }

        /// <summary>
        /// 地盤高の表示
        /// </summary>
        /// <param name="viewMode"></param>
        /// <param name="profileView"></param>
        /// <param name="nBandIndex"></param>
        /// <param name="varOriginBand"></param>
        /// <param name="titletxt"></param>
        /// <param name="Is2009"></param>
        /// <param name="wd"></param>
        /// <param name="acrxEntryPoint"></param>
        private static void drawjibantaka(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            // Labels each in-view station with the elevation of whichever band profile is of
            // existing-ground type, and still draws tick pairs where that profile has no range.
            IAeccProfileView m_profileView = profileView;
            IAeccAlignment m_align = m_profileView.Parent;
            IAeccStationEquations m_se = m_align.StationEquations;
            double m_pvSta_start;
            double m_pvSta_end;
            double m_band_length = (acrxEntryPoint.bandx) / 2;
            Point3d m_profileViewOrigin = varOriginBand;//プロファイルビューの左下
            dynamic m_bandInspect = ((IAeccProfileViewBandSet)m_profileView.BandSet).Item(nBandIndex);
            double bandheight = 0.0;
            bandheight = ((IAeccBandStyle)(m_bandInspect).BandStyle).Height;
            m_band_length = acrxEntryPoint.processunits(bandheight);

            IAeccDisplayStyle pDispStyle_profilelabel = null;
            IAeccDisplayStyle pDispStyle_profile = null;
            IAeccDisplayStyle pDispStyle_grid = null;
            IAeccBandTitleStyle pBandTitleStyle = null;
            IAeccProfile pProfile2d_existing = null;
            IAeccProfile pProfile2d_design = null;
            acrxEntryPoint.getBandCommonStyle(profileView, nBandIndex, ref pDispStyle_profilelabel, ref pDispStyle_profile, ref pDispStyle_grid, ref pBandTitleStyle, ref titletxt, ref pProfile2d_existing, ref pProfile2d_design);

            var layer = pDispStyle_grid.Layer;

            m_pvSta_start = m_profileView.StationStart;
            m_pvSta_end = m_profileView.StationEnd;
            acrxEntryPoint.getBackSta(m_pvSta_end, ref m_se, false);
            acrxEntryPoint.getBackSta1(m_pvSta_start, ref m_se, false);
            m_pvSta_start = acrxEntryPoint.getBackSta1(m_pvSta_start, ref m_se);
            m_pvSta_end = acrxEntryPoint.getBackSta(m_pvSta_end, ref m_se);

            if (Is2009)
            {
                // This branch refreshes the view with Update before its coordinates are queried.
                m_profileView.Update();
                double xx, yy;
                object misc;
                profileView.FindXYAtStationAndElevation(m_pvSta_start, 0, out xx, out yy, out misc);
                m_profileViewOrigin = new Point3d(xx, m_profileViewOrigin.Y, m_profileViewOrigin.Z);
            }
            else
            {
                acrxEntryPoint.DrawObiFrame(profileView, nBandIndex, ref m_profileViewOrigin, wd, (int)ObiItem.obiAll);
            }
            int bandstyleColor = 256;
            double bandstyletxtHeight = acrxEntryPoint.bandtxtheight;
            string bandstyleformat = acrxEntryPoint.dbstrForm;
            acrxEntryPoint.getBandStyle(profileView, "profiledata", acrxEntryPoint.bandName, ref bandstyleColor, ref bandstyletxtHeight, ref bandstyleformat);
            acrxEntryPoint.bandtxtheight = bandstyletxtHeight;
            acrxEntryPoint.dbstrForm = bandstyleformat;
            IAeccProfiles pPrfiles = m_align.Profiles;
            // This return comes after the frame and band style step, so the frame is drawn and the
            // shared height and format are updated even when a profile is missing.
            if (pProfile2d_existing == null || pProfile2d_design == null)
            {
                return;
            }

            AeccProfileType pRfTYpe = pProfile2d_existing.Type;
            AeccProfileType pDfTYpe = pProfile2d_design.Type;
            IAeccProfile pFinalProfile = null;
            // The design slot is checked first, so if both profiles are existing-ground the design
            // one is used; if neither is, nothing more is drawn.
            if (pDfTYpe == AeccProfileType.aeccExistingGround)
            {
                pFinalProfile = pProfile2d_design;
            }
            else if (pRfTYpe == AeccProfileType.aeccExistingGround)
            {
                pFinalProfile = pProfile2d_existing;
            }
            else
            {
                return;
            }

            List<double> stationList = new List<double>();
            List<double> elevationList = new List<double>();
            List<STAPRO> STAPROList = new List<STAPRO>();
            //整数円単位の断面データ位置とアライメント位置のステーション取得
            acrxEntryPoint.getAllStation(profileView, pProfile2d_existing, pProfile2d_design, ref stationList, ref elevationList, ref STAPROList);

            double startSta = 0.0;
            double endSta = 0.0;

            // The chosen profile's own station range limits where elevations are read.
            startSta = pFinalProfile.StartingStation;
            endSta = pFinalProfile.EndingStation;


            for (int pointCounter = 0; pointCounter < STAPROList.Count; ++pointCounter)
            {
                string strEle;
                double sta = STAPROList[pointCounter].oldval;
                if (sta < m_pvSta_start || sta > m_pvSta_end)
                {
                    continue;
                }
                Point3d pt1 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, m_band_length + m_profileViewOrigin.Y, 0.0);
                Point3d pt2 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, m_band_length - acrxEntryPoint.BandTextOffset + m_profileViewOrigin.Y, 0.0);
                Point3d pt3 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, 0.0 + m_profileViewOrigin.Y, 0.0);
                Point3d pt4 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, acrxEntryPoint.BandTextOffset + m_profileViewOrigin.Y, 0.0);
                var line1 = new Autodesk.AutoCAD.DatabaseServices.Line(pt1, pt2);
                var line2 = new Autodesk.AutoCAD.DatabaseServices.Line(pt3, pt4);
                Point3d pt = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, m_band_length / 2 + m_profileViewOrigin.Y, 0.0);

                // A label is written only inside that range, with a 0.00001 tolerance at the end
                // station so a station that misses endSta by rounding still gets its elevation;
                // the ticks below are drawn either way.
                if ((sta >= startSta && sta <= endSta) || (Math.Abs(sta - endSta) <= 0.00001))
                {
                    MText dText = new MText();
                    double ele;
                    ele = pFinalProfile.ElevationAt(sta);
                    // The elevation uses the shared dbstrForm, unlike DrawDesignPlanBand's fixed
                    // three decimals.
                    strEle = string.Format(acrxEntryPoint.dbstrForm, ele);
                    dText.ColorIndex = bandstyleColor;
                    dText.Contents = strEle;
                    dText.Location = pt;
                    dText.Rotation = 1.5707963267948966;
                    dText.TextHeight = acrxEntryPoint.bandtxtheight;
                    dText.Attachment = AttachmentPoint.MiddleCenter;
                    dText.Layer = layer;
                    wd.Geometry.Draw(dText);
                }
                line1.Layer = layer;
                line2.Layer = layer;
                line1.ColorIndex = bandstyleColor;
                line2.ColorIndex = bandstyleColor;
                wd.Geometry.Draw(line1);
                wd.Geometry.Draw(line2);

            }

            return;
        }

        /// <summary>
        /// 計画高の表示
        /// </summary>
        /// <param name="viewMode"></param>
        /// <param name="profileView"></param>
        /// <param name="nBandIndex"></param>
        /// <param name="varOriginBand"></param>
        /// <param name="titletxt"></param>
        /// <param name="Is2009"></param>
        /// <param name="wd"></param>
        /// <param name="acrxEntryPoint"></param>
        private static void DrawDesignPlanBand(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            // Same layout as drawjibantaka, but the labelled profile is the one of finished-ground
            // type and the elevation text has three fixed decimals.
            IAeccProfileView m_profileView = profileView;
            IAeccAlignment m_align = m_profileView.Parent;
            IAeccStationEquations m_se = m_align.StationEquations;
            double m_pvSta_start;
            double m_pvSta_end;
            double m_band_length = (acrxEntryPoint.bandx) / 2;
            Point3d m_profileViewOrigin = varOriginBand;//プロファイルビューの左下
            dynamic m_bandInspect = ((IAeccProfileViewBandSet)m_profileView.BandSet).Item(nBandIndex);
            double bandheight = 0.0;
            bandheight = ((IAeccBandStyle)(m_bandInspect).BandStyle).Height;
            m_band_length = acrxEntryPoint.processunits(bandheight);

            IAeccDisplayStyle pDispStyle_profilelabel = null;
            IAeccDisplayStyle pDispStyle_profile = null;
            IAeccDisplayStyle pDispStyle_grid = null;
            IAeccBandTitleStyle pBandTitleStyle = null;
            IAeccProfile pProfile2d_existing = null;
            IAeccProfile pProfile2d_design = null;
            acrxEntryPoint.getBandCommonStyle(profileView, nBandIndex, ref pDispStyle_profilelabel, ref pDispStyle_profile, ref pDispStyle_grid, ref pBandTitleStyle, ref titletxt, ref pProfile2d_existing, ref pProfile2d_design);

            var layer = pDispStyle_grid.Layer;

            m_pvSta_start = m_profileView.StationStart;
            m_pvSta_end = m_profileView.StationEnd;
            acrxEntryPoint.getBackSta(m_pvSta_end, ref m_se, false);
            acrxEntryPoint.getBackSta1(m_pvSta_start, ref m_se, false);
            m_pvSta_start = acrxEntryPoint.getBackSta1(m_pvSta_start, ref m_se);
            m_pvSta_end = acrxEntryPoint.getBackSta(m_pvSta_end, ref m_se);


            if (Is2009)
            {
                double xx;
                double yy;
                object misc = new object();
                profileView.FindXYAtStationAndElevation(m_pvSta_start, 0, out xx, out yy, out misc);
                m_profileViewOrigin = new Point3d(xx, m_profileViewOrigin.Y, m_profileViewOrigin.Z);
            }
            else
            {
                acrxEntryPoint.DrawObiFrame(profileView, nBandIndex, ref m_profileViewOrigin, wd, (int)ObiItem.obiAll);
            }

            // Here the null check comes before getBandStyle, so with a missing profile the shared
            // text height and format keep their previous values, although the frame is already
            // drawn.
            if (pProfile2d_existing == null || pProfile2d_design == null)
            {
                return;
            }
            int bandstyleColor = 256;
            double bandstyletxtHeight = acrxEntryPoint.bandtxtheight;
            string bandstyleformat = acrxEntryPoint.dbstrForm;
            acrxEntryPoint.getBandStyle(profileView, "profiledata", acrxEntryPoint.bandName, ref bandstyleColor, ref bandstyletxtHeight, ref bandstyleformat);
            acrxEntryPoint.bandtxtheight = bandstyletxtHeight;
            acrxEntryPoint.dbstrForm = bandstyleformat;

            IAeccProfiles pPrfiles = m_align.Profiles;
            AeccProfileType pRfTYpe, pDfTYpe;
            pRfTYpe = pProfile2d_existing.Type;
            pDfTYpe = pProfile2d_design.Type;
            IAeccProfile pFinalProfile = null;
            // The existing slot is checked first here, the reverse of drawjibantaka's order.
            if (pRfTYpe == AeccProfileType.aeccFinishedGround)
            {
                pFinalProfile = pProfile2d_existing;
            }
            else if (pDfTYpe == AeccProfileType.aeccFinishedGround)
            {
                pFinalProfile = pProfile2d_design;
            }
            else
            {
                return;
            }

            List<double> stationList = new List<double>();
            List<double> elevationList = new List<double>();
            List<STAPRO> STAPROList = new List<STAPRO>();
            //整数円単位の断面データ位置とアライメント位置のステーション取得
            acrxEntryPoint.getAllStation(profileView, pProfile2d_existing, pProfile2d_design, ref stationList, ref elevationList, ref STAPROList);
            double startSta = 0.0;
            double endSta = 0.0;

            startSta = pFinalProfile.StartingStation;
            endSta = pFinalProfile.EndingStation;

            for (int pointCounter = 0; pointCounter < STAPROList.Count; ++pointCounter)
            {
                string strEle;
                double sta = STAPROList[pointCounter].oldval;
                if (sta < m_pvSta_start || sta > m_pvSta_end)
                {
                    continue;
                }
                // Tick and anchor positions follow the same station-to-X mapping and band-height
                // offsets as the other bands.
                Point3d pt1 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, m_band_length + m_profileViewOrigin.Y, 0.0);
                Point3d pt2 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, m_band_length - acrxEntryPoint.BandTextOffset + m_profileViewOrigin.Y, 0.0);
                Point3d pt3 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, 0.0 + m_profileViewOrigin.Y, 0.0);
                Point3d pt4 = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, acrxEntryPoint.BandTextOffset + m_profileViewOrigin.Y, 0.0);
                var line1 = new Autodesk.AutoCAD.DatabaseServices.Line(pt1, pt2);
                var line2 = new Autodesk.AutoCAD.DatabaseServices.Line(pt3, pt4);
                Point3d pt = new Point3d(sta - m_pvSta_start + m_profileViewOrigin.X, m_band_length / 2 + m_profileViewOrigin.Y, 0.0);

                // There is no end tolerance here: a station past endSta by any amount gets only
                // its ticks.
                if (sta >= startSta && sta <= endSta)
                {
                    MText dText = new MText();
                    double ele = 0.0;
                    ele = pFinalProfile.ElevationAt(sta);
                    // F3 fixes three decimals, so 12.3456 shows as 12.346; the band format string
                    // is not used for this text.
                    strEle = ele.ToString("F3");
                    dText.ColorIndex = bandstyleColor;
                    dText.Contents = strEle;
                    dText.Location = pt;
                    dText.Rotation = 1.5707963267948966;
                    dText.TextHeight = acrxEntryPoint.bandtxtheight;
                    dText.Attachment = AttachmentPoint.MiddleCenter;
                    dText.Layer = layer;
                    wd.Geometry.Draw(dText);
                }
                line1.Layer = layer;
                line2.Layer = layer;
                line1.ColorIndex = bandstyleColor;
                line2.ColorIndex = bandstyleColor;
                wd.Geometry.Draw(line1);
                wd.Geometry.Draw(line2);

            }

            return;
        }

        /// <summary>
        /// 切土高の表示(表示されない)
        /// </summary>
        /// <param name="viewMode"></param>
        /// <param name="profileView"></param>
        /// <param name="nBandIndex"></param>
        /// <param name="varOriginBand"></param>
        /// <param name="titletxt"></param>
        /// <param name="Is2009"></param>
        /// <param name="wd"></param>
        /// <param name="acrxEntryPoint"></param>

        private static void drawkiridotaka(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            // Runs only the common setup: band height, grid layer, station range, origin or frame,
            // and band style. After the null check it updates the shared text height and format
            // and draws no per-station geometry.
            IAeccProfileView m_profileView = profileView;
            IAeccStationEquations m_se = ((IAeccAlignment)m_profileView.Parent).StationEquations;
            double m_band_length = (acrxEntryPoint.bandx) / 2;
            double m_pvSta_start;
            double m_pvSta_end;
            Point3d m_profileViewOrigin = varOriginBand;//プロファイルビューの左下
            dynamic m_bandInspect = ((IAeccProfileViewBandSet)m_profileView.BandSet).Item(nBandIndex);
            double bandheight = 0.0;
            bandheight = ((IAeccBandStyle)(m_bandInspect).BandStyle).Height;
            m_band_length = acrxEntryPoint.processunits(bandheight);

            IAeccDisplayStyle pDispStyle_profilelabel = null;
            IAeccDisplayStyle pDispStyle_profile = null;
            IAeccDisplayStyle pDispStyle_grid = null;
            IAeccBandTitleStyle pBandTitleStyle = null;
            IAeccProfile pProfile2d_existing = null;
            IAeccProfile pProfile2d_design = null;
            acrxEntryPoint.getBandCommonStyle(profileView, nBandIndex, ref pDispStyle_profilelabel, ref pDispStyle_profile, ref pDispStyle_grid, ref pBandTitleStyle, ref titletxt, ref pProfile2d_existing, ref pProfile2d_design);

            var layer = pDispStyle_grid.Layer;

            m_pvSta_start = m_profileView.StationStart;
            m_pvSta_end = m_profileView.StationEnd;
            acrxEntryPoint.getBackSta(m_pvSta_end, ref m_se, false);
            acrxEntryPoint.getBackSta1(m_pvSta_start, ref m_se, false);
            m_pvSta_start = acrxEntryPoint.getBackSta1(m_pvSta_start, ref m_se);
            m_pvSta_end = acrxEntryPoint.getBackSta(m_pvSta_end, ref m_se);

            if (Is2009)
            {
                double xx, yy;
                object misc;
                profileView.FindXYAtStationAndElevation(m_pvSta_start, 0, out xx, out yy, out misc);
                m_profileViewOrigin = new Point3d(xx, m_profileViewOrigin.Y, m_profileViewOrigin.Z);
            }
            else
            {
                acrxEntryPoint.DrawObiFrame(profileView, nBandIndex, ref m_profileViewOrigin, wd, (int)ObiItem.obiAll);
            }

            // With a missing profile the method returns before touching the shared height and
            // format; the frame from DrawObiFrame is still drawn.
            if (pProfile2d_existing == null || pProfile2d_design == null)
            {
                return;
            }
            int bandstyleColor = 256;
            double bandstyletxtHeight = acrxEntryPoint.bandtxtheight;
            string bandstyleformat = acrxEntryPoint.dbstrForm;
            // It uses the same style lookup and write-back as the other bands, so calling this
            // still changes bandtxtheight and dbstrForm for bands drawn after it.
            acrxEntryPoint.getBandStyle(profileView, "profiledata", acrxEntryPoint.bandName, ref bandstyleColor, ref bandstyletxtHeight, ref bandstyleformat);
            acrxEntryPoint.bandtxtheight = bandstyletxtHeight;
            acrxEntryPoint.dbstrForm = bandstyleformat;


        }
    }

}
