/*
 * Draws a custom left elevation axis for a Civil 3D profile view inside a drawable overrule's
 * WorldDraw, then hands the rest of the drawing to a banner routine. It reads alignment, label and
 * axis style settings through the Civil COM interop. It draws tick marks, formatted elevation
 * labels and a thin vertical bar as temporary geometry. The profile view's style name picks one of
 * three banner routines. Several results are written to instance fields (dimscale, bandtxtheight,
 * stapre, staview, majorval, minorval, offsetval, pProfileView) rather than locals, so they
 * outlast the call. dimscale must be set first because both scaling helpers at the end read it.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AECC.Interop.UiLand;
using Autodesk.AutoCAD.ApplicationServices;
using AeccCustomDraw.Common;
using AeccCustomDraw.Logic;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AECC.Interop.Land;
using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.Interop.Common;

namespace AeccCustomDraw
{
    public partial class AcrxEntryPoint : Autodesk.AutoCAD.GraphicsInterface.DrawableOverrule
    {
        /// <summary>
        /// Returns true only when GetBannerType yields a non-default banner type. It returns false
        /// early when there is no alignment or site, when the COM lookup throws, when the AutoCAD
        /// COM database is null, or when GetInterface fails. varOriginBand is copied into
        /// originpnt, and that local copy is the one handed by reference to the banner routines.
        /// </summary>
        public bool JPAeccProfileViewDraw(Autodesk.Civil.DatabaseServices.ProfileView proFileView, Point3d varOriginBand, Drawable drawable, WorldDraw wd)
        {
            bool ret = false;
            Point3d originpnt = varOriginBand;
            Autodesk.AutoCAD.DatabaseServices.Database currend = HostApplicationServices.WorkingDatabase;
            // processunits and processscale multiply by this field. A zero or negative DIMSCALE is
            // replaced by 1 so derived sizes never collapse to zero or flip sign.
            dimscale = currend.Dimscale;
            if (dimscale <= 0)
            {
                dimscale = 1.0;
            }

            // aeccApp and acadApp are instance fields. Both are used to reach the active
            // document's Civil and AutoCAD COM databases.
            IAeccDocument doc = (IAeccDocument)aeccApp.ActiveDocument;
            IAeccDatabase aeccCurrentDatabase;
            Autodesk.AutoCAD.Interop.Common.AcadDatabase acCurrendDatabase =
                (Autodesk.AutoCAD.Interop.Common.AcadDatabase)
                acadApp.ActiveDocument.Database;
            aeccCurrentDatabase = (IAeccDatabase)aeccApp.ActiveDocument.Database;
            try
            {
                AeccAlignmentsSiteless pAlignmentSiteless = doc.AlignmentsSiteless;
                AeccAlignment pAligment = new AeccAlignmentClass();
                AeccSites pSites = doc.Sites;
                AeccSite pSite = new AeccSiteClass();
                // With no siteless alignments, the first site's first alignment is fetched. This
                // runs before the emptiness check below, so any exception it raises lands in the
                // catch and the method returns false.
                if (pAlignmentSiteless.Count == 0)
                {
                    pAligment = aeccCurrentDatabase.Sites.Item(0).Alignments.Item(0);
                }

                // With neither siteless alignments nor sites there is nothing to draw, so the
                // method reports false.
                if (pAlignmentSiteless.Count <= 0 && pSites.Count <= 0)
                {
                    return ret;
                }
                // A siteless alignment takes precedence. The first one is used whenever any exist.
                AeccAlignment pNowAlignment = new AeccAlignmentClass();
                if (pAlignmentSiteless.Count == 0)
                {
                    pNowAlignment = pAligment;
                }
                else
                {
                    pNowAlignment = pAlignmentSiteless.Item(0);
                }
                AeccProfileViews pProfileViews = pNowAlignment.ProfileViews;
                if (pProfileViews.Count <= 0)
                {
                    // The chosen alignment may have no profile views. In that case the first site
                    // alignment is tried; the view drawn is found below through its own alignment.
                    AeccProfileViews pProfileTemp1 = pSites.Count > 0 ? pSites.Item(0).Alignments.Item(0).ProfileViews : pProfileViews;
                    if (pProfileTemp1.Count > 0)
                    {
                        pProfileView = pProfileTemp1.Item(0);
                    }
                }
                else
                {
                    // pProfileView is an instance field, not a local. Only the first profile view
                    // of the chosen alignment is kept.
                    pProfileView = pProfileViews.Item(0);
                }


            }
            catch (System.Exception)
            {
                // Any COM failure during the lookup above ends the call with false and draws
                // nothing.
                return ret;
            }

            if (acCurrendDatabase != null)
            {
                if (aeccCurrentDatabase != null)
                {
                    IAeccSettingsRoot pSettingsRoot = aeccCurrentDatabase.Settings;
                    if (pSettingsRoot != null)
                    {
                        IAeccSettingsDrawing pSetDrawing = pSettingsRoot.DrawingSettings;
                        if (pSetDrawing != null)
                        {
                            IAeccSettingsUnitZone pSetUnitZone = pSetDrawing.UnitZoneSettings;
                            if (pSetUnitZone != null)
                            {
                                // The 1000 default is overwritten at once. The band text height is
                                // 2.5 per 1000 of drawing scale, e.g. scale 500 gives 1.25.
                                double DrawingScale = 1000;
                                DrawingScale = pSetUnitZone.DrawingScale;
                                bandtxtheight = DrawingScale * 2.5 / 1000;
                            }
                        }
                    }
                }
                IAeccAlignment pAlign = null;
                IAeccProfileView pProfileview = null;
                // GetInterface resolves the COM profile view and alignment for the managed
                // proFileView being drawn. Without both, nothing further is drawn.
                if (GetInterface(doc, proFileView, ref pProfileview, ref pAlign) == false)
                {
                    return ret;
                }
                if (pAlign != null)
                {
                    IAeccAlignmentLabelSet pAlignLabelset = pAlign.LabelSet;
                    IAeccLabelMajorStationSet pAlignMajorStaSet = pAlignLabelset.MajorStationLabelSet;
                    IAeccLabelMinorStationSet pAlignMinorStaSet = pAlignLabelset.MinorStationLabelSet;
                    int mCount = 0;
                    int lCount = 0;
                    int i = 0;
                    int ipos = 0;
                    mCount = pAlignMajorStaSet.Count;
                    lCount = pAlignMinorStaSet.Count;
                    // Both fields are reset on every call, so a prefix or flag from an earlier
                    // draw does not survive when no major-station item matches.
                    staview = 0;
                    stapre = string.Empty;
                    // Only the first major-station item of the right type is read, and the loop
                    // breaks after it. If that item's style has no text components, the loop also
                    // breaks and majorval keeps whatever it held before.
                    for (i = 0; i < mCount; i++)
                    {
                        ipos = 0;
                        IAeccLabelMajorStationSetItem pLabMajorSta = pAlignMajorStaSet.Item(i);
                        if (pLabMajorSta.Type == AeccLabelSetType.aeccLabelSetTypeMajorStation)
                        {
                            majorval = pLabMajorSta.Increment;
                            IAeccLabelStyleTextComponents pTextComponents = pLabMajorSta.Style.TextComponents;
                            if (pTextComponents.Count <= 0)
                            {
                                break;
                            }

                            AeccPropertyString pTextCon = pTextComponents[0].Contents;
                            string textformaty = string.Empty;
                            string textvalsea = pTextCon.Value;
                            ipos = -1;
                            // The station prefix is the text before the first "<" of the first
                            // text component, e.g. "No.<...>" gives stapre "No.". Without a "<",
                            // stapre stays empty.
                            ipos = textvalsea.IndexOf("<");
                            if (ipos != -1)
                            {
                                stapre = textvalsea.Substring(0, ipos);
                            }

                            // staview becomes 1 whenever "|FD" appears anywhere in the contents.
                            if (textvalsea.IndexOf("|FD") != -1)
                            {
                                staview = 1;
                            }
                            break;
                        }
                    }

                    // With no minor-station items, the minor increment falls back to the major
                    // one. With items but none of minor type, minorval keeps its earlier value.
                    if (lCount <= 0)
                    {
                        minorval = majorval;
                    }
                    i = 0;
                    for (i = 0; i < lCount; i++)
                    {
                        IAeccLabelMinorStationSetItem pLabMinorSta = pAlignMinorStaSet.Item(i);
                        if (pLabMinorSta.Type == AeccLabelSetType.aeccLabelSetTypeMinorStation)
                        {
                            minorval = pLabMinorSta.Increment;
                            IAeccLabelStyleTextComponents pTextComponents = pLabMinorSta.Style.TextComponents;
                            if (pTextComponents.Count <= 0)
                            {
                                break;
                            }

                            IAeccLabelStyleTextComponent pTextCom = pTextComponents[0];
                            break;
                        }
                    }

                    // The elevation axis is taken from the view style's left axis. Its offset,
                    // tick styles and 2D display layer and color drive all geometry below.
                    AeccProfileViewStyle prostyle = pProfileview.Style;
                    AeccAxisStyle axisyStyle = prostyle.LeftAxis;
                    double maxelev = pProfileview.ElevationMax;
                    double minelev = pProfileview.ElevationMin;
                    double verscale = pProfileview.VerticalScale;
                    AeccTickStyle minTick;
                    AeccTickStyle maxTick;
                    // elevval is the elevation range in unscaled units, e.g. 120 max and 100 min
                    // give 20.
                    double elevval = maxelev - minelev;
                    offsetval = axisyStyle.Offset;
                    minTick = axisyStyle.MinorTickStyle;
                    maxTick = axisyStyle.MajorTickStyle;
                    AeccDisplayStyle displayStyle = axisyStyle.DisplaySyle2d;
                    string layername = string.Empty;
                    // These defaults are overwritten at once from the axis display style.
                    int ccolor = 256;
                    string clayer = string.Empty;
                    clayer = displayStyle.Layer;
                    ccolor = displayStyle.Color;
                    layername = clayer;
                    double mDrawsize = 2.5;
                    int prec = 3;
                    string txtfmt = string.Empty;
                    mDrawsize = maxTick.Height;
                    txtfmt = maxTick.Text;
                    double tminintver = minTick.Interval;
                    double tminsize = minTick.Size;
                    double mintickinv = maxTick.Interval;
                    double mintks = maxTick.Size;
                    string formats = txtfmt;
                    ipos = -1;
                    // Label precision is the single character right after "|P" in the major tick
                    // text format, e.g. "...|P2" gives 2. Without "|P", the precision stays 3.
                    ipos = formats.IndexOf("|P");
                    if (ipos != -1)
                    {
                        prec = int.Parse(formats.Substring(ipos + 2, 1));

                    }
                    double minint1 = mintickinv;
                    double minint2 = tminintver;
                    // Tick sizes are scaled by dimscale times 1000, e.g. 0.005 with dimscale 1
                    // becomes 5.
                    tminsize = processunits(tminsize);
                    mintks = processunits(mintks);
                    // Tick counts come from the unscaled intervals; only then are the intervals
                    // scaled to drawing distances. For example, range 20 with major interval 5 and
                    // vertical scale 10 gives mtick2 = 4 and a spacing of 50.
                    int ptick1 = (int)(elevval / tminintver);
                    int mtick2 = (int)(elevval / mintickinv);
                    tminintver *= verscale;
                    mintickinv *= verscale;
                    string tickLabel = string.Empty;
                    string profilename = pProfileview.Style.Name;
                    bool isOverrideDraw = false;
                    // GetBannerType takes the style name by reference and sets isOverrideDraw. ret
                    // becomes true for every non-default type, including any type the branches
                    // below do not handle.
                    BANNERTYPE btype = GetBannerType(ref profilename, ref isOverrideDraw);
                    ret = btype != default(BANNERTYPE);
                    // JH and MLIT share the same axis drawing and differ only in which banner
                    // routine runs at the end.
                    if (btype == BANNERTYPE.btJH || btype == BANNERTYPE.btMLIT)
                    {
                        // In override mode the method draws none of its own axis geometry or
                        // labels. Only the banner routine runs, and it receives the flag.
                        if (!isOverrideDraw)
                        {
                            // Minor ticks use a strict bound, so no minor tick is drawn at the top
                            // elevation. The major loop uses <= and does include it, e.g. range 20
                            // with minor interval 1 draws minor ticks at 0 through 19.
                            for (int iy = 0; iy < ptick1; iy++)
                            {
                                // Each tick starts offsetval to the left of the origin and runs
                                // further left by the tick size, at height iy times the scaled
                                // interval.
                                Point3d ptt0 = new Point3d((-1) * (offsetval) + originpnt.X, iy * tminintver + originpnt.Y, 0);
                                Point3d ptt1 = new Point3d((-1) * (offsetval + tminsize) + originpnt.X, iy * tminintver + originpnt.Y, 0);
                                Line mline = new Line(ptt0, ptt1);
                                mline.ColorIndex = ccolor;
                                mline.Layer = layername;
                                wd.Geometry.Draw(mline);
                                // Each temporary Line is disposed right after it is drawn. None is
                                // added to the database.
                                mline.Dispose();
                            }
                        }

                        for (int ix = 0; ix <= mtick2; ix++)
                        {
                            Point3d ptt0 = new Point3d((-1) * (offsetval) + originpnt.X, ix * mintickinv + originpnt.Y, 0);
                            Point3d ptt1 = new Point3d((-1) * (offsetval + mintks) + originpnt.X, ix * mintickinv + originpnt.Y, 0);
                            if (!isOverrideDraw)
                            {
                                Line mline = new Line(ptt0, ptt1);
                                mline.ColorIndex = ccolor;
                                mline.Layer = layername;
                                wd.Geometry.Draw(mline);
                                mline.Dispose();
                            }
                            // The label elevation uses minint1, the unscaled major interval,
                            // because mintickinv has already been multiplied by the vertical
                            // scale.
                            double tickElev = minelev + ix * minint1;
                            // Builds a custom numeric format with prec zeros after the point, e.g.
                            // prec 3 gives "{0:0.000}", so 101.5 prints as "101.500".
                            string fmt = string.Format("{0}", "{0:0.");
                            for (int x = 0; x < prec; x++)
                            {
                                fmt += "0";
                            }
                            fmt += "}";
                            tickLabel = string.Format(fmt, tickElev);
                            // The bottom tick's label carries a "DL=" prefix, e.g. "DL=100.000".
                            if (ix == 0)
                            {
                                string txtm = tickLabel;
                                tickLabel = string.Format("DL={0}", txtm);
                            }
                            // The label anchor moves left by 10% of the text height plus half the
                            // minor tick size, and up by 10% of the text height, from the tick's
                            // inner end.
                            double tempx = ptt0.X;
                            double tempy = ptt0.Y;
                            tempx -= processunits(mDrawsize) * 0.1;
                            tempx -= tminsize / 2;
                            tempy += processunits(mDrawsize) * 0.1;
                            Point3d pt1pp = new Point3d(tempx, tempy, ptt0.Z);
                            if (!isOverrideDraw)
                            {
                                CMText mtext = new CMText();
                                mtext.Color = (ushort)ccolor;
                                mtext.LayerName = layername;
                                mtext.Align = 9;
                                mtext.TextString = tickLabel;
                                mtext.TextHeight = processunits(mDrawsize);
                                mtext.Location = pt1pp;
                                mtext.Create(wd);
                            }
                            if (ix == 0)
                            {
                                Extents2d eExtents2d = CADCommon.FromAcDbTextStyleAndExtents(tickLabel, processunits(mDrawsize));
                                double tpx = pt1pp.X;
                                tpx -= (eExtents2d.MaxPoint.X - eExtents2d.MinPoint.X);
                                if (isOverrideDraw)
                                {
                                    tpx += offsetval;
                                }
                                Point3d pt1pp1 = new Point3d(tpx, pt1pp.Y + processscale(5.0), pt1pp.Z);
                            }
                        }
                        // The bar is a closed rectangle half a minor tick wide. It spans from the
                        // origin up to the full scaled elevation range, e.g. 20 times 10 gives
                        // 200.
                        if (!isOverrideDraw)
                        {
                            Point3d ptt0 = new Point3d((-1) * (offsetval) + originpnt.X, 0 + originpnt.Y, 0);
                            Point3d ptt1 = new Point3d((-1) * (offsetval + tminsize / 2) + originpnt.X, 0 + originpnt.Y, 0);
                            Point3d ptt2 = new Point3d((-1) * (offsetval + tminsize / 2) + originpnt.X, elevval * verscale + originpnt.Y, 0);
                            Point3d ptt3 = new Point3d((-1) * (offsetval) + originpnt.X, elevval * verscale + originpnt.Y, 0);
                            Line mline1 = new Line(ptt0, ptt1);
                            Line mline2 = new Line(ptt1, ptt2);
                            Line mline3 = new Line(ptt2, ptt3);
                            Line mline4 = new Line(ptt3, ptt0);
                            mline1.ColorIndex = ccolor;
                            mline1.Layer = layername;
                            mline2.ColorIndex = ccolor;
                            mline2.Layer = layername;
                            mline3.ColorIndex = ccolor;
                            mline3.Layer = layername;
                            mline4.ColorIndex = ccolor;
                            mline4.Layer = layername;
                            wd.Geometry.Draw(mline1);
                            wd.Geometry.Draw(mline2);
                            wd.Geometry.Draw(mline3);
                            wd.Geometry.Draw(mline4);
                            mline1.Dispose();
                            mline2.Dispose();
                            mline3.Dispose();
                            mline4.Dispose();
                        }
                        // originpnt is passed by reference, so the banner routine may move the
                        // origin.
                        if (btype == BANNERTYPE.btJH)
                        {
                            drawbanner1(pProfileview, verscale, ref originpnt, isOverrideDraw, wd);
                        }
                        else
                        {
                            drawbanner2(pProfileview, verscale, ref originpnt, isOverrideDraw, wd);
                        }

                    }
                    else if (btype == BANNERTYPE.btHRDB)
                    {
                        double psz1 = processscale(5.0);
                        double psz2 = processscale(15.0);
                        if (!isOverrideDraw)
                        {
                            for (int iy = 0; iy < ptick1; iy++)
                            {
                                Point3d ptt0 = new Point3d((-1) * (offsetval) + originpnt.X, iy * tminintver + originpnt.Y, 0);
                                Point3d ptt1 = new Point3d((-1) * (offsetval + tminsize) + originpnt.X, iy * tminintver + originpnt.Y, 0);
                                Line mline = new Line(ptt0, ptt1);
                                mline.ColorIndex = ccolor;
                                mline.Layer = layername;
                                wd.Geometry.Draw(mline);
                                mline.Dispose();
                            }
                        }
                        for (int ix = 0; ix <= mtick2; ix++)
                        {
                            Point3d ptt0 = new Point3d((-1) * (offsetval) + originpnt.X, ix * mintickinv + originpnt.Y, 0);
                            Point3d ptt1 = new Point3d((-1) * (offsetval + mintks) + originpnt.X, ix * mintickinv + originpnt.Y, 0);
                            if (!isOverrideDraw)
                            {
                                Line mline = new Line(ptt0, ptt1);
                                mline.ColorIndex = ccolor;
                                mline.Layer = layername;
                                wd.Geometry.Draw(mline);
                                mline.Dispose();
                            }
                            double tickElev = minelev + ix * minint1;
                            string fmt = string.Format("{0}", "{0:0.");
                            for (int x = 0; x < prec; x++)
                            {
                                fmt += "0";
                            }
                            fmt += "}";
                            tickLabel = string.Format(fmt, tickElev);
                            if (ix == 0)
                            {
                                string txtm = tickLabel;
                                if (isOverrideDraw)
                                {
                                    tickLabel = string.Format("{0}", txtm);
                                }
                                else
                                {
                                    tickLabel = string.Format("DL={0}", txtm);
                                }

                            }
                            // This is the same label anchor offset as in the JH/MLIT branch: left
                            // by 10% of text height plus half the minor tick size, and up by 10%.
                            ptt0 = new Point3d(ptt0.X - processunits(mDrawsize) * 0.1 - tminsize / 2, ptt0.Y + processunits(mDrawsize) * 0.1, ptt0.Z);
                            if (!isOverrideDraw)
                            {
                                CMText mtext = new CMText();
                                mtext.Color = (ushort)ccolor;
                                mtext.LayerName = layername;
                                mtext.Align = 9;
                                mtext.TextString = tickLabel;
                                mtext.TextHeight = processunits(mDrawsize);
                                mtext.Location = ptt0;
                                mtext.Create(wd);
                            }
                            if (ix == 0)
                            {
                                Extents2d eExtents2d = CADCommon.FromAcDbTextStyleAndExtents(tickLabel, processunits(mDrawsize));
                                double tpx = 0;
                                if (isOverrideDraw)
                                {
                                    tpx = ptt0.X;
                                    tpx -= (eExtents2d.MaxPoint.X - eExtents2d.MinPoint.X);
                                    if (isOverrideDraw)
                                    {
                                        tpx += offsetval;
                                    }
                                    Point3d pt1pp1 = new Point3d(tpx, ptt0.Y + processscale(5.0), ptt0.Z);
                                }
                                else
                                {
                                    tpx = ptt1.X;
                                    tpx -= psz1;
                                    if (isOverrideDraw)
                                    {
                                        tpx += offsetval;
                                    }
                                    Point3d pt1pp1 = new Point3d(tpx, (-1) * processscale(20.0) + originpnt.Y, ptt1.Z);
                                }
                            }
                        }
                        // This is the same closed bar as in the JH/MLIT branch, drawn only outside
                        // override mode.
                        if (!isOverrideDraw)
                        {
                            Point3d ptt0 = new Point3d((-1) * (offsetval) + originpnt.X, 0 + originpnt.Y, 0);
                            Point3d ptt1 = new Point3d((-1) * (offsetval + tminsize / 2) + originpnt.X, 0 + originpnt.Y, 0);
                            Point3d ptt2 = new Point3d((-1) * (offsetval + tminsize / 2) + originpnt.X, elevval * verscale + originpnt.Y, 0);
                            Point3d ptt3 = new Point3d((-1) * (offsetval) + originpnt.X, elevval * verscale + originpnt.Y, 0);
                            Line mline1 = new Line(ptt0, ptt1);
                            Line mline2 = new Line(ptt1, ptt2);
                            Line mline3 = new Line(ptt2, ptt3);
                            Line mline4 = new Line(ptt3, ptt0);
                            mline1.ColorIndex = ccolor;
                            mline1.Layer = layername;
                            mline2.ColorIndex = ccolor;
                            mline2.Layer = layername;
                            mline3.ColorIndex = ccolor;
                            mline3.Layer = layername;
                            mline4.ColorIndex = ccolor;
                            mline4.Layer = layername;
                            wd.Geometry.Draw(mline1);
                            wd.Geometry.Draw(mline2);
                            wd.Geometry.Draw(mline3);
                            wd.Geometry.Draw(mline4);
                            mline1.Dispose();
                            mline2.Dispose();
                            mline3.Dispose();
                            mline4.Dispose();
                        }

                        // drawbanner also receives originpnt by reference, together with the
                        // vertical scale and the override flag.
                        drawbanner(pProfileview, verscale, ref originpnt, isOverrideDraw, wd);

                    }

                }
            }

            // Reaching this point means ret holds the banner-type result, or false if the AutoCAD
            // COM database was null.
            return ret;
        }

        /// <summary>
        /// Multiplies by dimscale and then by 1000, e.g. 2.5 with dimscale 2 gives 5000. It is used
        /// for tick sizes and text height.
        /// </summary>
        private double processunits(double val)
        {
            return val * dimscale * 1000;
        }

        /// <summary>
        /// Multiplies by dimscale only, e.g. 5.0 with dimscale 2 gives 10.
        /// </summary>
        private double processscale(double val)
        {
            return val * dimscale;
        }

    }
}
