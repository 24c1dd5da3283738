/*
 * Draws the horizontal-geometry band of a Civil 3D profile view as a curvature diagram, as part of
 * a DrawableOverrule that renders through a WorldDraw. The view's station range is first mapped
 * through the alignment's station equations, and the band height and text style are read from the
 * band style. A first pass over every alignment entity picks one vertical scale that fits the
 * sharpest radius, and a second pass draws each entity clipped to the view. Tangents lie on the
 * baseline, arcs become offset lines with BC/EC ticks and IP data, standalone spirals become
 * sloped lines with A, L and KA/KE labels, and spiral-curve-spiral groups are drawn as three
 * joined segments.
 */
using System;
using System.IO;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Line = Autodesk.AutoCAD.DatabaseServices.Line;
using Autodesk.AutoCAD.Colors;
using Autodesk.AECC.Interop.Land;
using AeccCustomDraw.Logic;


namespace AeccCustomDraw
{
    public partial class AcrxEntryPoint : DrawableOverrule
    {
        /// <summary>
        /// Draws the horizontal-geometry band of a profile view as a curvature diagram. The
        /// baseline sits at mid-height of the band (dscale / 2 above varOriginBand1.Y), and one station unit maps to
        /// one drawing unit along X, so X = station - dStart + varOriginBand1.X. Curves are offset from the baseline
        /// by 1000 * dmScale / R: right-hand (clockwise) curves go up, left-hand curves go down.
        /// </summary>
        private static void DrawHeimen2(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            // The profile view's parent alignment supplies both the entity list and the station
            // equations. Those equations are passed by reference into each station conversion
            // helper below.
            IAeccProfileView pView = profileView;
            IAeccAlignment pAlign = pView.Parent;
            IAeccStationEquations stationEquations = pAlign.StationEquations;



            // dStart and dEnd bound the visible part of the alignment. dscale starts at 50 but is
            // replaced by the converted band height before any geometry uses it.
            double dStart;
            double dEnd;
            double dscale = 50;
            // These are the raw view stations read straight from the profile view, before any
            // station-equation mapping is applied.
            dStart = pView.StationStart;
            dEnd = pView.StationEnd;
            // These two calls run with false before their results are taken by the calls below.
            // Only the second pair is assigned back to dStart and dEnd.
            acrxEntryPoint.getBackSta(dEnd, ref stationEquations, false);  //视图的结束桩号
            acrxEntryPoint.getBackSta1(dStart, ref stationEquations, false);  //视图的起点桩号
            // From here on, dStart and dEnd are the view's start and end stations after the
            // station-equation mapping. Every in-view test below compares entity stations against
            // this pair.
            dStart = acrxEntryPoint.getBackSta1(dStart, ref stationEquations);
            dEnd = acrxEntryPoint.getBackSta(dEnd, ref stationEquations);
            // Point3d is a struct and the parameter is not passed by reference, so moving
            // varOriginBand1 below never changes the caller's varOriginBand.
            Point3d varOriginBand1 = varOriginBand;

            // The band item at nBandIndex supplies the style whose height sets the vertical size
            // of the whole diagram.
            AeccProfileViewBandSetItem band = pView.BandSet.Item(nBandIndex);
            double dHeight = 0;
            // The height is read in the band style's own units and is converted on the next step
            // before it is used as a drawing length.
            dHeight = band.BandStyle.Height;
            // The band height is converted into drawing units. dscale then decides the baseline
            // position (dscale / 2) and the vertical room available to the curve offsets.
            dscale = acrxEntryPoint.processunits(dHeight);
            // These six references start as null and are filled by reference by getBandCommonStyle
            // along with titletxt.
            IAeccDisplayStyle pBorderDisplayStyle = null;
            IAeccDisplayStyle pTitleBoxDisplayStyle = null;
            IAeccDisplayStyle pTitleBoxTextDisplayStyle = null;
            IAeccBandTitleStyle pBandTitleStyle = null;
            IAeccProfile pProfile1 = null;
            IAeccProfile pProfile2 = null;
            // The call fills these by reference. pTitleBoxTextDisplayStyle must come back non-null,
            // because its layer is read on the next line and every line and label in the band is placed on it.
            acrxEntryPoint.getBandCommonStyle(profileView, nBandIndex, ref pBorderDisplayStyle, ref pTitleBoxDisplayStyle, ref pTitleBoxTextDisplayStyle, ref pBandTitleStyle, ref titletxt, ref pProfile1, ref pProfile2);
            // label is reused as the format string for every text placed in this method and is
            // reassigned before each use.
            string label;
            label = string.Empty;
            String strLayer = pTitleBoxTextDisplayStyle.Layer;
            // In the Is2009 path, the band's X origin is moved to the X of the view start station
            // dStart (at elevation 0), and Y and Z stay as they were. In the other path, DrawObiFrame
            // draws the frame and can adjust varOriginBand1 by reference.
            if (Is2009)
            {
                // FindXYAtStationAndElevation returns the drawing coordinates of a
                // station/elevation point in the view. Only the X of station dStart is taken for
                // the band origin.
                double xOrigin;
                double yOrigin;
                object gridProjectStation;
                profileView.FindXYAtStationAndElevation(dStart, 0, out xOrigin, out yOrigin, out gridProjectStation);
                varOriginBand1 = new Point3d(xOrigin, varOriginBand1.Y, varOriginBand1.Z);
            }
            else
                acrxEntryPoint.DrawObiFrame(profileView, nBandIndex, ref varOriginBand1, wd, (int)ObiItem.obiAll);
            

            // These are initial placeholders. The arc branches overwrite pStart and pEnd before
            // any use.
            Point3d pStart = new Point3d(varOriginBand1.X, dscale / 2 + varOriginBand1.Y, 0);
            Point3d pEnd = new Point3d(dEnd - dStart + varOriginBand1.X, dscale / 2 + varOriginBand1.Y, 0);
            // 256 is the ByLayer value in the AutoCAD color index. It is the starting value before
            // the band style overrides it by reference.
            int color = 256;
            // Text height and number format are seeded from the shared fields, so whatever the
            // previous draw left there goes into the ref call below.
            double bandtxtheight = acrxEntryPoint.bandtxtheight;
            string strForm = acrxEntryPoint.dbstrForm;
            // Color, text height and number format are read from the band style. They are written
            // back to the shared fields, so later draws in this pass start from these values.
            acrxEntryPoint.getBandStyle(profileView, "horizontalgeometry", acrxEntryPoint.bandName, ref color, ref bandtxtheight, ref strForm);
            acrxEntryPoint.bandtxtheight = bandtxtheight;
            acrxEntryPoint.dbstrForm = strForm;
            // The entity collection is read by position with Item (0 to Count - 1) and by entity
            // id with EntityAtId, and the two are not the same numbering.
            IAeccAlignmentEntities pEntities = pAlign.Entities;
            // These neighbour-tracking variables are shared by every arc branch and are reset
            // before each lookup, so no arc sees the neighbours of an earlier one.
            int en_Before = 0;
            int en_After = 0;
            IAeccAlignmentEntity entityBefore = null;
            IAeccAlignmentEntity entityAfter = null;
            AeccAlignmentEntityType typeBefore = AeccAlignmentEntityType.aeccArc;
            AeccAlignmentEntityType typeAfter = AeccAlignmentEntityType.aeccArc;
            // ecount is reused as the loop bound in both passes. mcount is the position index and
            // is reset to 0 before each pass.
            int ecount = 0;
            int mcount = 0;
            // The first pass over the entities picks a vertical scale so that the sharpest curve
            // still fits. It starts at 10 and halves dmScale until 1000 * dmScale / |R| < 0.9 * dscale
            // / 2. For example, with dscale = 20 and R = 200: 10 gives an offset of 50 (too big), 5
            // gives 25, 2.5 gives 12.5, 1.25 gives 6.25, and 0.625 gives 3.125, which is below 9.
            // A radius of 0 would never leave the loop.
            double dmScale = 10;
            // Every entity in the alignment is scanned here, including ones outside the view, so a
            // sharp curve anywhere shrinks the scale for the whole band.
            ecount = pEntities.Count;
            mcount = 0;
            while (mcount < ecount)
            {
                IAeccAlignmentEntity pEntity = pEntities.Item(mcount);
                AeccAlignmentEntityType etype = pEntity.Type;
                // Only arcs and spiral-curve-spiral groups affect the scale. Standalone spirals
                // are not checked and are drawn with whatever scale the arcs and groups left.
                if (etype == AeccAlignmentEntityType.aeccArc)
                {
                    // The cast matches the type that was just tested, and the null check guards
                    // the branch.
                    IAeccAlignmentArc hqa = (IAeccAlignmentArc)pEntity;
                    if (hqa != null)
                    {
                        double ldbR = 0;
                        ldbR = hqa.Radius;
                        // The test is rewritten as |R| < 2000 * dmScale / (0.9 * dscale), which means
                        // the offset 1000 * dmScale / |R| must stay under 90% of half the band
                        // height.
                        while (Math.Abs(ldbR) < 1000 * dmScale * 2 / (dscale * 9 / 10))
                        {
                            // dmScale only ever decreases, so after the pass it fits the smallest
                            // absolute radius seen. Every later offset uses this single value,
                            // which keeps curve heights in the same scale across the band.
                            dmScale = dmScale / 2;
                        }
                    }
                }
                else if (etype == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup)
                {
                    // For a spiral-curve-spiral group, only the inner arc's radius counts, because
                    // the spirals run to that radius and never go past it.
                    IAeccAlignmentArc hqa = ((IAeccAlignmentSCSGroup)pEntity).Arc;
                    if (hqa != null)
                    {
                        double ldbR = 0;
                        ldbR = hqa.Radius;
                        while (Math.Abs(ldbR) < 1000 * dmScale * 2 / (dscale * 9 / 10))
                        {
                            dmScale = dmScale / 2;
                        }
                    }
                }
                // The index advances for every entity type, including tangents and spirals that
                // the scale test ignores.
                mcount++;
            }


                // These hold the current entity's raw start and end stations. They are overwritten
                // for each tangent, arc and spiral, while groups use their own locals.
                double dmStationStart = 0, dmStationEnd = 0;
            // pStart1 and pEnd1 carry over from one entity to the next. Several branches below
            // only replace X, or only Y, so stale values from the previous entity can stay in the
            // untouched coordinate.
            Point3d pStart1 = new Point3d(), pEnd1 = new Point3d();
            // ptmp is the shared anchor for labels. Several places keep its previous Z, which
            // starts at 0 and is only ever set to 0 or copied Z values.
            Point3d ptmp = new Point3d();
            pStart1 = new Point3d(varOriginBand1.X, dscale / 2 + varOriginBand1.Y, pStart1.Z);
            pEnd1 = new Point3d(varOriginBand1.X, dscale / 2 + varOriginBand1.Y, pEnd1.Z);
            // This is the running IP number shown in the curve labels. It goes up only for arcs
            // and for complete spiral-curve-spiral groups, and tangents and standalone spirals do
            // not advance it.
            int isstart = 0;
            // The second pass restarts from position 0 so that entities are drawn in alignment
            // order, which the running IP number depends on.
            mcount = 0;
            // The second pass draws each entity, clipped to [dStart, dEnd]. Three overlap cases are tested
            // in order: the start is inside the view; only the end is inside; or the entity spans
            // the whole view. Anything else is skipped.
            while (mcount < ecount)
            {
                // Each entity is dispatched on its type. Types other than tangent, arc, spiral and
                // spiral-curve-spiral group fall through and draw nothing.
                IAeccAlignmentEntity pEntity = pEntities.Item(mcount);
                AeccAlignmentEntityType etype = pEntity.Type;
                if (etype == AeccAlignmentEntityType.aeccTangent)
                {
                    IAeccAlignmentTangent hta = (IAeccAlignmentTangent)pEntity;
                    //切线
                    if (hta != null)//直线
                    {
                        // These are raw alignment stations, compared directly against the mapped
                        // dStart and dEnd.
                        dmStationStart = hta.StartingStation;
                        dmStationEnd = hta.EndingStation;
                        bool bdraw = false;
                        // Tangents are drawn on the baseline itself, because their curvature is
                        // zero.
                        if (dmStationStart >= dStart && dmStationStart < dEnd)
                        {
                            // X maps station to drawing distance from the band's left edge. For
                            // example, with dStart = 1000, station 1250 and origin X = 5, X = 1250
                            // - 1000 + 5 = 255.
                            pStart1 = new Point3d(dmStationStart - dStart + varOriginBand1.X, pStart1.Y, pStart1.Z);
                            if (dmStationEnd >= dStart && dmStationEnd <= dEnd)
                            {
                                // The end X is measured from pStart1.X by the entity length. For a
                                // tangent from 1250 to 1400, the line runs from 255 to 405 in the
                                // example above.
                                pEnd1 = new Point3d(pStart1.X + dmStationEnd - dmStationStart, pEnd1.Y, pEnd1.Z);

                            }
                            else
                            {
                                // When the tangent runs past the view, its end is clipped at dEnd.
                                // With dEnd = 1300, the end X is 255 + 1300 - 1250 = 305, the
                                // band's right edge.
                                pEnd1 = new Point3d(pStart1.X + dEnd - dmStationStart, pEnd1.Y, pEnd1.Z);
                            }
                            bdraw = true;
                        }
                        else if (dmStationEnd > dStart && dmStationEnd < dEnd)
                        {
                            // Here the tangent starts left of the view and ends inside it, so the
                            // line is drawn from the band's left edge to the tangent end.
                            bdraw = true;
                            pStart1 = new Point3d(varOriginBand1.X, pStart1.Y, pStart1.Z);
                            pEnd1 = new Point3d(pStart1.X + dmStationEnd - dStart, pEnd1.Y, pEnd1.Z);
                        }
                        else if (dStart > dmStationStart && dStart < dmStationEnd)
                        {
                            // This is the case where the tangent covers the whole view and so is
                            // drawn across the full band width. An entity that ends exactly at
                            // dStart matches none of the three tests: for [900, 1000] with dStart
                            // = 1000, each test fails and nothing is drawn.
                            bdraw = true;
                            pStart1 = new Point3d(varOriginBand1.X, pStart1.Y, pStart1.Z);
                            pEnd1 = new Point3d(pStart1.X + dEnd - dStart, pEnd1.Y, pEnd1.Z);

                        }
                        else
                            bdraw = false;
                        if (bdraw)
                        {
                            // Both Y values are reset to the baseline, because pStart1 and pEnd1
                            // may still carry curve offsets left by a previous arc or spiral.
                            pEnd1 = new Point3d(pEnd1.X, dscale / 2 + varOriginBand1.Y, pEnd1.Z);
                            pStart1 = new Point3d(pStart1.X, dscale / 2 + varOriginBand1.Y, pStart1.Z);
                            // The Line is transient: it is drawn through the WorldDraw geometry
                            // and disposed straight away, and it is never added to a database
                            // here.
                            Line line = new Line(pStart1, pEnd1);
                            line.Layer = strLayer;
                            line.ColorIndex = color;
                            wd.Geometry.Draw(line);
                            line.Dispose();
                        }
                    }

                }
                else if (etype == AeccAlignmentEntityType.aeccArc)
                {
                    IAeccAlignmentArc hqa = (IAeccAlignmentArc)pEntity;
                    //圆曲线
                    if (hqa != null)//arc
                    {
                        // The IP counter advances before the in-view tests, so numbering follows
                        // the arc's position in the whole alignment even when earlier arcs are off
                        // screen.
                        isstart++;
                        double ldbR = 0;
                        ldbR = hqa.Radius;
                        dmStationStart = hqa.StartingStation;
                        dmStationEnd = hqa.EndingStation;

                        // ldbR is signed: positive for clockwise (right-hand) and negative for
                        // counterclockwise (left-hand). That sign decides whether the offset goes
                        // up or down, and it also picks the label alignment and the (L)/(R) tag.
                        if (!hqa.Clockwise)
                        {
                            //逆时针
                            ldbR = -1 * ldbR;
                        }
                        bool bdraw = false;
                        // These are the same three overlap tests as for tangents. The first branch
                        // also draws the BC and EC labels, because the arc's start lies inside the
                        // view.
                        if (dmStationStart >= dStart && dmStationStart < dEnd)
                        {
                            pStart1 = new Point3d(dmStationStart - dStart + varOriginBand1.X, pStart1.Y, pStart1.Z);
                            if (dmStationEnd >= dStart && dmStationEnd <= dEnd)
                            {
                                pEnd1 = new Point3d(pStart1.X + dmStationEnd - dmStationStart, pEnd1.Y, pEnd1.Z);
                                // A vertical tick is drawn at the arc end, from the curve offset
                                // down to the baseline. It is drawn only when neither neighbour is
                                // a spiral. Next to a spiral, the sloped spiral line already joins
                                // the baseline to the offset.
                                pStart = new Point3d(dmStationEnd - dStart + varOriginBand1.X, dscale / 2 + 1000 * dmScale / ldbR + varOriginBand1.Y, pStart.Z);
                                pEnd = new Point3d(pStart.X, dscale / 2 + varOriginBand1.Y, pEnd.Z);
                                en_Before = 0;
                                en_After = 0;
                                // EntityBefore and EntityAfter are entity ids, and 0 or less means
                                // there is no neighbour. When there is no neighbour, the type
                                // stays aeccArc, so the tick is drawn. The after-id is also
                                // required to be no greater than ecount.
                                en_Before = hqa.EntityBefore;
                                en_After = hqa.EntityAfter;
                                entityBefore = null;
                                entityAfter = null;
                                if (en_Before > 0)
                                {
                                    entityBefore = pEntities.EntityAtId(en_Before);
                                }
                                if (en_After <= ecount && en_After > 0)
                                {
                                    entityAfter = pEntities.EntityAtId(en_After);
                                }
                                typeBefore = AeccAlignmentEntityType.aeccArc;
                                typeAfter = AeccAlignmentEntityType.aeccArc;
                                if (entityBefore != null)
                                {
                                    typeBefore = entityBefore.Type;
                                }
                                if (entityAfter != null)
                                {
                                    typeAfter = entityAfter.Type;
                                }
                                if (typeBefore != AeccAlignmentEntityType.aeccSpiral
                                       && typeAfter != AeccAlignmentEntityType.aeccSpiral)
                                {
                                    Line line = new Line(pStart, pEnd);
                                    line.ColorIndex = color;
                                    line.Layer = strLayer;
                                    wd.Geometry.Draw(line);
                                    line.Dispose();
                                }
                            }
                            else
                            {
                                // The arc runs past dEnd, so its end is clipped to the band's
                                // right edge and no end tick is drawn. The EC label below is still
                                // placed, at this clipped X.
                                pEnd1 = new Point3d(pStart1.X + dEnd - dmStationStart, pEnd1.Y, pEnd1.Z);
                            }
                            // Besides the offset line and the IP data below, this branch draws
                            // the arc's start and end ticks and the BC and EC labels.
                            bdraw = true;
                            // This is the same neighbour lookup as above. It is repeated here
                            // because this path also runs when the arc end is outside the view.
                            en_Before = 0;
                            en_After = 0;
                            en_Before = hqa.EntityBefore;
                            en_After = hqa.EntityAfter;
                            entityBefore = null;
                            entityAfter = null;
                            if (en_Before > 0)
                            {
                                entityBefore = pEntities.EntityAtId(en_Before);
                            }
                            if (en_After <= ecount && en_After > 0)
                            {
                                entityAfter = pEntities.EntityAtId(en_After);
                            }
                            typeBefore = AeccAlignmentEntityType.aeccArc;
                            typeAfter = AeccAlignmentEntityType.aeccArc;
                            if (entityBefore != null)
                            {
                                typeBefore = entityBefore.Type;
                            }
                            if (entityAfter != null)
                            {
                                typeAfter = entityAfter.Type;
                            }
                            // This is the start tick at the arc's BC, following the same
                            // no-adjacent-spiral rule as the end tick.
                            if (typeBefore != AeccAlignmentEntityType.aeccSpiral
                                   && typeAfter != AeccAlignmentEntityType.aeccSpiral)
                            {
                                pStart = new Point3d(pStart1.X, dscale / 2 + 1000 * dmScale / ldbR + varOriginBand1.Y, pStart.Z);
                                pEnd = new Point3d(pStart1.X, dscale / 2 + varOriginBand1.Y, pEnd.Z);
                                Line line = new Line(pStart, pEnd);
                                line.ColorIndex = color;
                                line.Layer = strLayer;
                                wd.Geometry.Draw(line);
                                line.Dispose();
                            }
                            CMText ct = new CMText();
                            ct.LayerName = strLayer;
                            ct.Color = (ushort)color;
                            // Left-hand curves hang below the baseline, so their labels anchor on
                            // the other side from right-hand curves. Each label sits 0.1 text
                            // heights off the baseline, on the side away from the curve.
                            if (ldbR < 0)
                                ct.Align = 3;
                            else
                                ct.Align = 9;

                            // The format strings use {0} placeholders, and the station text comes
                            // from getAheadSta rendered with F3, so 1234.5 shows as 1234.500.
                            label = string.Empty;
                            label = "BC={0}";

                            // Labels show the ahead station, meaning the station-equation-adjusted
                            // value of the raw station, to 3 decimals.
                            ct.TextString = string.Format(label, acrxEntryPoint.getAheadSta(dmStationStart, ref stationEquations).ToString("F3"));
                            ct.TextHeight = acrxEntryPoint.bandtxtheight;
                            // For a right-hand arc (ldbR > 0), the anchor sits 0.1 text heights
                            // above the baseline; otherwise it sits below. With a text height of
                            // 2.5, the shift is 0.25.
                            if (ldbR > 0)
                                ptmp = new Point3d(pStart1.X, dscale / 2 + acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pStart1.Z);
                            else
                                ptmp = new Point3d(pStart1.X, dscale / 2 - acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pStart1.Z);
                            ct.Location = ptmp;
                            ct.Create(wd);

                            // The EC label uses the mirrored alignment pair (1/7 against 3/9 for
                            // BC) and is anchored at pEnd1.X on the same side of the baseline as
                            // BC.
                            CMText ct1 = new CMText();
                            ct1.LayerName = strLayer;
                            ct1.Color = (ushort)color;
                            if (ldbR < 0)
                                ct1.Align = 1;
                            else
                                ct1.Align = 7;
                            label = "EC={0}";
                            ct1.TextString = string.Format(label, acrxEntryPoint.getAheadSta(dmStationEnd, ref stationEquations).ToString("F3"));
                            ct1.TextHeight = acrxEntryPoint.bandtxtheight;
                            if (ldbR > 0)
                                ptmp = new Point3d(pEnd1.X, dscale / 2 + acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pEnd1.Z);
                            else
                                ptmp = new Point3d(pEnd1.X, dscale / 2 - acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pEnd1.Z);
                            ct1.Location = ptmp;
                            ct1.Create(wd);

                        }
                        else if (dmStationEnd > dStart && dmStationEnd < dEnd)
                        {
                            // Here the arc starts before the view and ends inside it. The offset
                            // line starts at the band's left edge, and an end tick and EC label
                            // are placed at the arc end.
                            bdraw = true;
                            pStart1 = new Point3d(varOriginBand1.X, pStart1.Y, pStart1.Z);
                            pEnd1 = new Point3d(pStart1.X + dmStationEnd - dStart, pEnd1.Y, pEnd1.Z);
                            // The end tick runs from the curve offset at the arc end down to the
                            // baseline, and it is subject to the same no-adjacent-spiral rule as
                            // in the first branch.
                            pStart = new Point3d(dmStationEnd - dStart + varOriginBand1.X, dscale / 2 + 1000 * dmScale / ldbR + varOriginBand1.Y, pStart.Z);
                            pEnd = new Point3d(pStart.X, dscale / 2 + varOriginBand1.Y, pEnd.Z);
                            en_Before = 0;
                            en_After = 0;
                            en_Before = hqa.EntityBefore;
                            en_After = hqa.EntityAfter;
                            entityBefore = null;
                            entityAfter = null;
                            if (en_Before > 0)
                            {
                                entityBefore = pEntities.EntityAtId(en_Before);
                            }
                            if (en_After <= ecount && en_After > 0)
                            {
                                entityAfter = pEntities.EntityAtId(en_After);
                            }
                            typeBefore = AeccAlignmentEntityType.aeccArc;
                            typeAfter = AeccAlignmentEntityType.aeccArc;
                            if (entityBefore != null)
                            {
                                typeBefore = entityBefore.Type;
                            }
                            if (entityAfter != null)
                            {
                                typeAfter = entityAfter.Type;
                            }
                            if (typeBefore != AeccAlignmentEntityType.aeccSpiral
                                   && typeAfter != AeccAlignmentEntityType.aeccSpiral)
                            {
                                Line line = new Line(pStart, pEnd);
                                line.ColorIndex = color;
                                line.Layer = strLayer;
                                wd.Geometry.Draw(line);
                                line.Dispose();
                            }
                            // No BC label is drawn in this branch, because the arc's start station
                            // lies left of the view.
                            CMText ct1 = new CMText();
                            ct1.LayerName = strLayer;
                            ct1.Color = (ushort)color;
                            if (ldbR < 0)
                                ct1.Align = 1;
                            else
                                ct1.Align = 7;
                            label = string.Empty;
                            label = "EC={0}";
                            ct1.TextString = string.Format(label, acrxEntryPoint.getAheadSta(dmStationEnd, ref stationEquations).ToString("F3"));
                            ct1.TextHeight = acrxEntryPoint.bandtxtheight;
                            if (ldbR > 0)
                                ptmp = new Point3d(pEnd1.X, dscale / 2 + acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pEnd1.Z);
                            else
                                ptmp = new Point3d(pEnd1.X, dscale / 2 - acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pEnd1.Z);
                            ct1.Location = ptmp;
                            ct1.Create(wd);
                        }
                        else if (dStart > dmStationStart && dStart < dmStationEnd)
                        {
                            // The arc covers the whole view. No ticks or BC/EC labels are drawn,
                            // only the full-width offset line and the IP data block below.
                            bdraw = true;
                            pStart1 = new Point3d(varOriginBand1.X, pStart1.Y, pStart1.Z);
                            pEnd1 = new Point3d(pStart1.X + dEnd - dStart, pEnd1.Y, pEnd1.Z);
                        }
                        else
                        {
                            bdraw = false;
                        }
                        // bdraw is set by the three overlap branches. When none matched, the arc
                        // is skipped entirely, but isstart has already been advanced for it.
                        if (bdraw)
                        {
                            // The Y values are reset to the baseline first, so the offset added
                            // next is measured from it and not from stale Y values.
                            pEnd1 = new Point3d(pEnd1.X, dscale / 2 + varOriginBand1.Y, pEnd1.Z);
                            pStart1 = new Point3d(pStart1.X, dscale / 2 + varOriginBand1.Y, pStart1.Z);
                            // This horizontal line at the curve offset is the curvature-diagram
                            // level for a constant radius R.
                            pStart = new Point3d(pStart1.X, pStart1.Y + 1000 * dmScale / ldbR, pStart.Z);
                            pEnd = new Point3d(pEnd1.X, pStart.Y, pEnd.Z);
                            Line line = new Line(pStart, pEnd);
                            line.Layer = strLayer;
                            line.ColorIndex = color;
                            wd.Geometry.Draw(line);
                            line.Dispose();
                            // The IP data block is a separate CMText whose alignment (8 for left,
                            // 2 for right) depends on the side of the curve.
                            CMText ct1 = new CMText();
                            ct1.LayerName = strLayer;
                            ct1.Color = (ushort)color;
                            string string_X;
                            if (ldbR < 0)
                            {
                                string_X = "(L)";
                                ct1.Align = 8;
                            }
                            else
                            {
                                string_X = "(R)";
                                ct1.Align = 2;
                            }
                            // The arc's deflection angle, external tangent, length and external
                            // secant are shown as returned by the alignment API, each formatted
                            // with F3 and not otherwise converted.
                            double IA = 0;
                            IA = hqa.DeflectedAngle;
                            double TL = 0;
                            TL = hqa.ExternalTangent;
                            double CL = 0;
                            CL = hqa.Length;
                            double SL = 0;
                            SL = hqa.ExternalSecant;
                            label = string.Empty;
                            strForm.Substring(2);
                            // These are the label fields: the IP number and side, then IA, R as
                            // |R|, TL, CL and SL, each to 3 decimals.
                            label = "IP.{0} {1}\nIA={2} R={3}\nTL={4} CL={5} SL={6}";

                            // For the third arc, turning left with R = -200, the first line reads
                            // "IP.3 (L)". R is printed as 200.000, because the sign is carried
                            // only by the tag.
                            ct1.TextString = string.Format(label, isstart, string_X, (IA).ToString("F3"), (Math.Abs(ldbR)).ToString("F3"), (TL).ToString("F3"), (CL).ToString("F3"), (SL).ToString("F3"));
                            ct1.TextHeight = acrxEntryPoint.bandtxtheight;
                            // The curve-data block is centred over the offset line. It sits 0.1
                            // text heights outside it, above for left curves and below for right
                            // curves, so it stays inside the band.
                            ptmp = new Point3d((pStart.X + pEnd.X) / 2, dscale / 2 + 1000 * dmScale / ldbR + acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, ptmp.Z);
                            if (ldbR > 0)
                                ptmp = new Point3d(ptmp.X, dscale / 2 + 1000 * dmScale / ldbR - acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, ptmp.Z);
                            ct1.Location = ptmp;
                            ct1.Create(wd);
                        }

                    }
                }
                else if (etype == AeccAlignmentEntityType.aeccSpiral)
                {
                    // A standalone spiral is drawn as a straight sloped line between its baseline
                    // end and its curved end, with A and L written along it.
                    IAeccAlignmentSpiral hsa = (IAeccAlignmentSpiral)pEntity;
                    //缓和曲线
                    if (hsa != null)//spiral
                    {
                        // ldbRI and ldbRO are the entry and exit radii. ldbA is the spiral
                        // parameter and ldbl its length, and both are used only in the labels.
                        AeccAlignmentSpiralDirectionType dir;
                        double ldbR = 0;
                        double ldbl = 0;
                        double ldbRI = 0;
                        double ldbRO = 0;
                        double ldbA = 0;
                        int iType = 0;
                        // Length feeds the L label directly, while the clipping fractions below
                        // use the station difference.
                        ldbl = hsa.Length;

                        ldbA = hsa.A;
                        ldbRI = hsa.RadiusIn;
                        // An infinite radius marks the tangent side; that end is treated as having zero radius,
                        // and iType records which end. iType 0 means RadiusIn is the tangent side,
                        // so the spiral rises from the baseline to R at its end. iType 1 means the
                        // curve is at the start and it falls back to the baseline.
                        string num = $"{ldbRI:0.000}";
                        if (double.IsInfinity(ldbRI))
                        {
                            ldbRI = 0;
                            iType = 0;
                        }

                        // RadiusOut is checked after RadiusIn, so when both are infinite, iType
                        // ends as 1.
                        ldbRO = hsa.RadiusOut;
                        num = $"{ldbRO:0.000}";
                        if (double.IsInfinity(ldbRO))
                        {
                            ldbRO = 0;
                            iType = 1;
                        }
                        // Direction is the only source of the sign for a standalone spiral,
                        // because the radii read from the API are used as given.
                        dir = hsa.Direction;
                        dmStationStart = hsa.StartingStation;
                        dmStationEnd = hsa.EndingStation;
                        // The signed radius comes from the curved end: RadiusOut for iType 0 and
                        // RadiusIn for iType 1. It is negated for left-hand spirals so that the
                        // offset direction matches the arcs.
                        if (iType == 0)
                        {
                            if (dir == AeccAlignmentSpiralDirectionType.aeccAlignmentSpiralDirectionLeft)
                                ldbR = -1 * ldbRO;
                            else
                                ldbR = ldbRO;
                        }
                        else
                        {
                            if (dir == AeccAlignmentSpiralDirectionType.aeccAlignmentSpiralDirectionLeft)
                                ldbR = -1 * ldbRI;
                            else
                                ldbR = ldbRI;
                        }
                        // flagtype plays the same role as bdraw for arcs. It is set by the three
                        // overlap branches and gates all the drawing and labels.
                        bool flagtype = false;
                        // The same three overlap tests are used as for tangents and arcs, but here
                        // each branch also decides the Y at both ends from iType and any clipping.
                        if (dmStationStart >= dStart && dmStationStart < dEnd)
                        {
                            pStart1 = new Point3d(dmStationStart - dStart + varOriginBand1.X, pStart1.Y, pStart1.Z);
                            if (dmStationEnd >= dStart && dmStationEnd <= dEnd)
                            {
                                // Both ends are inside the view. iType 0 rises from the baseline
                                // at the start to the full offset at the end, and iType 1 is the
                                // mirror image.
                                pEnd1 = new Point3d(pStart1.X + dmStationEnd - dmStationStart, pEnd1.Y, pEnd1.Z);
                                if (iType == 0)
                                {
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + varOriginBand1.Y, pStart1.Z);
                                    pEnd1 = new Point3d(pEnd1.X, dscale / 2 + 1000 * dmScale / ldbR + varOriginBand1.Y, pEnd1.Z);
                                }
                                else
                                {
                                    pEnd1 = new Point3d(pEnd1.X, dscale / 2 + varOriginBand1.Y, pEnd1.Z);
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + 1000 * dmScale / ldbR + varOriginBand1.Y, pStart1.Z);
                                }

                            }
                            else
                            {
                                // The spiral's start is in view but its end is past dEnd, so X is
                                // clipped at the band's right edge and Y is interpolated at dEnd.
                                pEnd1 = new Point3d(pStart1.X + dEnd - dmStationStart, pEnd1.Y, pEnd1.Z);
                                if (iType == 0)
                                {
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + varOriginBand1.Y, pStart1.Z);
                                    // The spiral is cut at dEnd, and Y is scaled by the fraction of
                                    // its length inside the view. For example, if a 100-long
                                    // spiral has 40 units past dEnd, then (dEnd - start) / length = 0.6.
                                    // This product scales the offset above the baseline dscale / 2.
                                    pEnd1 = new Point3d(pEnd1.X, dscale / 2 + 1000 * dmScale / ldbR * (dEnd - dmStationStart) / (dmStationEnd - dmStationStart) + varOriginBand1.Y, pEnd1.Z);
                                }
                                else
                                {
                                    // The curved start gets the full offset; the end cut at dEnd keeps what
                                    // is left of it before the tangent end.
                                    pEnd1 = new Point3d(pEnd1.X, dscale / 2 + 1000 * dmScale / ldbR * (dmStationEnd - dEnd) / (dmStationEnd - dmStationStart) + varOriginBand1.Y, pEnd1.Z);
                                    // For iType 1, the start is the curved end, so it gets the
                                    // full offset.
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + 1000 * dmScale / ldbR + varOriginBand1.Y, pStart1.Z);
                                }

                            }
                            flagtype = true;

                        }
                        else if (dmStationEnd > dStart && dmStationEnd < dEnd)
                        {
                            // Here the spiral starts left of the view. The line begins at the
                            // band's left edge with Y interpolated at dStart, and the end stays
                            // exact.
                            flagtype = true;
                            pStart1 = new Point3d(varOriginBand1.X, pStart1.Y, pStart1.Z);
                            pEnd1 = new Point3d(pStart1.X + dmStationEnd - dStart, pEnd1.Y, pEnd1.Z);
                            if (iType == 0)
                            {
                                // For example, a spiral from 900 to 1000 with dStart = 950 gives
                                // the fraction (950 - 900) / 100 = 0.5, so the line starts at half
                                // the full offset.
                                pStart1 = new Point3d(pStart1.X, dscale / 2 + 1000 * dmScale / ldbR * (dStart - dmStationStart) / (dmStationEnd - dmStationStart) + varOriginBand1.Y, pStart1.Z);
                                pEnd1 = new Point3d(pEnd1.X, dscale / 2 + 1000 * dmScale / ldbR + varOriginBand1.Y, pEnd1.Z);
                            }
                            else
                            {
                                pEnd1 = new Point3d(pEnd1.X, dscale / 2 + varOriginBand1.Y, pEnd1.Z);
                                // For iType 1, the fraction is measured back from the tangent end.
                                // In the same example, (1000 - 950) / 100 = 0.5 of the offset
                                // remains at dStart.
                                pStart1 = new Point3d(pStart1.X, dscale / 2 + 1000 * dmScale / ldbR * (dmStationEnd - dStart) / (dmStationEnd - dmStationStart) + varOriginBand1.Y, pStart1.Z);
                            }
                        }
                        else if (dStart > dmStationStart && dStart < dmStationEnd)
                        {
                            // The spiral covers the whole view. X spans the full band width, and
                            // both Y values are interpolated, at dStart and at dEnd.
                            flagtype = true;
                            pStart1 = new Point3d(varOriginBand1.X, pStart1.Y, pStart1.Z);
                            pEnd1 = new Point3d(pStart1.X + dEnd - dStart, pEnd1.Y, pEnd1.Z);
                            if (iType == 0)
                            {
                                // The spiral spans the view, so both ends are interpolated
                                // linearly along its length at dStart and dEnd.
                                pStart1 = new Point3d(pStart1.X, dscale / 2 + 1000 * dmScale / ldbR * (dStart - dmStationStart) / (dmStationEnd - dmStationStart) + varOriginBand1.Y, pStart1.Z);
                                pEnd1 = new Point3d(pEnd1.X, dscale / 2 + 1000 * dmScale / ldbR * (dEnd - dmStationStart) / (dmStationEnd - dmStationStart) + varOriginBand1.Y, pEnd1.Z);
                            }
                            else
                            {
                                // For iType 1, both fractions count from the spiral's tangent end,
                                // so the line falls from the larger fraction at dStart to the
                                // smaller one at dEnd.
                                pEnd1 = new Point3d(pEnd1.X, dscale / 2 + 1000 * dmScale / ldbR * (dmStationEnd - dEnd) / (dmStationEnd - dmStationStart) + varOriginBand1.Y, pEnd1.Z);
                                pStart1 = new Point3d(pStart1.X, dscale / 2 + 1000 * dmScale / ldbR * (dmStationEnd - dStart) / (dmStationEnd - dmStationStart) + varOriginBand1.Y, pStart1.Z);
                            }

                        }
                        else
                        {
                            flagtype = false;
                        }
                        // Labels and the line are drawn only when one of the overlap branches
                        // matched, and the line uses the Y values that branch computed.
                        if (flagtype)
                        {
                            if (iType == 0)
                            {
                                // KA is labelled only where the tangent-side start is strictly
                                // inside the view. For iType 1 spirals, KE is labelled only where
                                // the end is strictly inside.
                                if (dmStationStart > dStart && dmStationStart < dEnd)
                                {
                                    CMText ct = new CMText();
                                    ct.LayerName = strLayer;
                                    ct.Color = (ushort)color;
                                    if (ldbR < 0)
                                        ct.Align = 3;
                                    else
                                        ct.Align = 9;
                                    label = string.Empty;
                                    label = "KA={0}";

                                    ct.TextString = string.Format(label, acrxEntryPoint.getAheadSta(dmStationStart, ref stationEquations).ToString("F3"));

                                    ct.TextHeight = acrxEntryPoint.bandtxtheight;
                                    if (ldbR > 0)
                                        ptmp = new Point3d(pStart1.X, dscale / 2 + acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, ptmp.Z);
                                    else
                                        ptmp = new Point3d(pStart1.X, dscale / 2 - acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, ptmp.Z);

                                    ct.Location = ptmp;
                                    ct.Create(wd);
                                }
                            }
                            else
                            {
                                if (dmStationEnd > dStart && dmStationEnd < dEnd)
                                {
                                    CMText ct1 = new CMText();
                                    ct1.LayerName = strLayer;
                                    ct1.Color = (ushort)color;
                                    if (ldbR < 0)
                                        ct1.Align = 1;
                                    else
                                        ct1.Align = 7;
                                    label = string.Empty;
                                    label = "KE={0}";
                                    ct1.TextString = string.Format(label, acrxEntryPoint.getAheadSta(dmStationEnd, ref stationEquations).ToString("F3"));
                                    ct1.TextHeight = acrxEntryPoint.bandtxtheight;
                                    if (ldbR > 0)
                                        ptmp = new Point3d(pEnd1.X, dscale / 2 + acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pEnd1.Z);
                                    else
                                        ptmp = new Point3d(pEnd1.X, dscale / 2 - acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pEnd1.Z);
                                    ct1.Location = ptmp;
                                    ct1.Create(wd);
                                }
                            }
                            // pStart and pEnd take the final clipped end points, so that the slope
                            // and midpoint used by the A and L labels match the drawn line.
                            pStart = new Point3d(pStart1.X, pStart1.Y, pStart.Z);
                            pEnd = new Point3d(pEnd1.X, pEnd1.Y, pEnd.Z);
                            Line line = new Line(pStart, pEnd);
                            line.ColorIndex = color;
                            line.Layer = strLayer;
                            wd.Geometry.Draw(line);
                            line.Dispose();
                            // The A label takes the absolute value of the spiral parameter.
                            // Alignment 8 puts it on the upper side of the sloped line, opposite
                            // the L label.
                            CMText ct1o = new CMText();
                            ct1o.LayerName = strLayer;
                            ct1o.Color = (ushort)color;
                            ct1o.Align = 8;
                            label = string.Empty;
                            label = "A={0}";
                            label = string.Format(label, Math.Abs(ldbA).ToString("F3"));
                            ct1o.TextString = label;
                            // Text angle is the slope of the spiral line in degrees. A zero-length
                            // clipped segment gives a zero X difference, and that division
                            // produces NaN or infinity.
                            ct1o.Angle = 180 * Math.Atan((pEnd.Y - pStart.Y) / (pEnd.X - pStart.X)) / Math.PI;
                            ct1o.TextHeight = acrxEntryPoint.bandtxtheight;
                            // The midpoint of the drawn line is the base point for both the A and
                            // L labels.
                            ptmp = new Point3d((pStart.X + pEnd.X) / 2, (pEnd.Y + pStart.Y) / 2, ptmp.Z);
                            // mValue13 is the line's slope, dy/dx. It is reused for the normal
                            // offset of both labels, so they sit symmetrically about the line.
                            double mValue13 = (pEnd.Y - pStart.Y) / (pEnd.X - pStart.X);
                            // A and L are placed on opposite sides of the sloped line, 0.1 text
                            // heights away along its unit normal (-m, 1) / sqrt(1 + m²). For a
                            // slope of m = 0.5, the shift is (-0.045, 0.089) times the text
                            // height.
                            Point3d pTmp13 = new Point3d(ptmp.X - acrxEntryPoint.bandtxtheight * 0.1 * mValue13 / Math.Sqrt(1 + mValue13 * mValue13), ptmp.Y + acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + mValue13 * mValue13), ptmp.Z);
                            ct1o.Location = pTmp13;
                            ct1o.Create(wd);

                            // The L label has the same rotation as A but uses alignment 2, and it
                            // is moved along the negative normal, so it sits on the other side of
                            // the line.
                            CMText spiralD = new CMText() { LayerName = strLayer, Color = (ushort)color, Angle = 180 * Math.Atan((pEnd.Y - pStart.Y) / (pEnd.X - pStart.X)) / Math.PI, Align = 2 };
                            label = "L={0}";
                            label = string.Format(label, ldbl.ToString("F3"));
                            spiralD.TextString = label;
                            spiralD.TextHeight = acrxEntryPoint.bandtxtheight;
                            // This mirrors the A offset: with slope 0.5 and a text height of 2,
                            // the point moves by (+0.089, -0.179) from the midpoint.
                            pTmp13 = new Point3d(ptmp.X + acrxEntryPoint.bandtxtheight * 0.1 * mValue13 / Math.Sqrt(1 + mValue13 * mValue13), ptmp.Y - acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + mValue13 * mValue13), ptmp.Z);
                            spiralD.Location = pTmp13;
                            spiralD.Create(wd);
                        }
                    }
                }
                else if (etype == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup)
                {
                    // A spiral-curve-spiral group is drawn as three pieces in order: the rising
                    // in-spiral, the constant-radius arc, and the falling out-spiral.
                    IAeccAlignmentSCSGroup hsa = (IAeccAlignmentSCSGroup)pEntity;
                    if (hsa != null)
                    {
                        IAeccAlignmentSpiral lac;
                        // The group's parts are read once. If any of them is null, the whole group
                        // is skipped and the IP counter is not advanced.
                        lac = hsa.SpiralIn;
                        IAeccAlignmentArc hqa;
                        hqa = hsa.Arc;
                        IAeccAlignmentSpiral loa;
                        loa = hsa.SpiralOut;
                        // The group is drawn only when both spirals and the arc are present.
                        // gdbSta and gdbSte then become the arc's own start and end, taken from
                        // the spiral ends, wherever a spiral has a positive length.
                        if (lac != null && loa != null && hqa != null)
                        {
                            // The group counts as one IP, so its label shares the same numbering
                            // as standalone arcs.
                            isstart++;
                            double gdbLR = 0;
                            bool bdraw = true;
                            bool bdraw2 = true;
                            bool bdraw3 = true;
                            // The arc radius gives the magnitude here. Its sign is applied just
                            // below, from the in-spiral direction or from the arc's turn.
                            gdbLR = hqa.Radius;
                            double gdbSta = 0;
                            double gdbSte = 0;
                            // gdbSta and gdbSte start as the group's own ends. When a spiral has
                            // zero length, the arc begins or ends at the group boundary and no
                            // sloped piece is needed.
                            gdbSta = hsa.StartingStation;
                            gdbSte = hsa.EndingStation;
                            double gdblength = 0;
                            double gdblengtho = 0;
                            gdblength = lac.Length;
                            gdblengtho = loa.Length;
                            if (gdblength > 0)
                            {
                                gdbSta = lac.EndingStation;
                                // The group's side is taken from the incoming spiral's direction.
                                // When that spiral has zero length, the arc's own turn gives it.
                                if (lac.Direction == AeccAlignmentSpiralDirectionType.aeccAlignmentSpiralDirectionLeft)
                                    gdbLR = gdbLR * -1;
                            }
                            else if (!hqa.Clockwise)
                                gdbLR = gdbLR * -1;
                            // When the out-spiral has length, the arc ends where that spiral
                            // starts. Otherwise gdbSte stays at the group's end station.
                            if (gdblengtho > 0)
                            {
                                gdbSte = loa.StartingStation;
                            }
                            // dStaStart and dStaEnd are the group's outer stations, where the
                            // diagram touches the baseline.
                            double dStaStart = 0;
                            double dStaEnd = 0;
                            dStaStart = hsa.StartingStation;
                            dStaEnd = hsa.EndingStation;
                            // Part 1 is the incoming spiral, from the group start (baseline) to
                            // the arc start (offset). When the spiral has zero length, the divisor
                            // is 0, so those branches use the full offset directly.
                            if (dStaStart >= dStart && dStaStart < dEnd)
                            {
                                // The in-spiral starts inside the view at the baseline. If the arc
                                // start is also inside, the line ends at the full offset at
                                // gdbSta.
                                pStart1 = new Point3d(dStaStart - dStart + varOriginBand1.X, dscale / 2 + varOriginBand1.Y, 0);
                                if (gdbSta >= dStart && gdbSta < dEnd)
                                {
                                    pEnd1 = new Point3d(gdbSta - dStart + varOriginBand1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, pEnd1.Z);
                                }
                                else
                                {
                                    pEnd1 = new Point3d(dEnd - dStart + varOriginBand1.X, pEnd1.Y, pEnd1.Z);
                                    if (gdbSta - dStaStart == 0)
                                        pEnd1 = new Point3d(pEnd1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, pEnd1.Z);
                                    else
                                        pEnd1 = new Point3d(pEnd1.X, dscale / 2 + ((dEnd - dStaStart)) * (1000 * dmScale / gdbLR) / (gdbSta - dStaStart) + varOriginBand1.Y, pEnd1.Z);
                                }
                            }
                            else if (gdbSta > dStart && gdbSta < dEnd)
                            {
                                // The in-spiral starts left of the view. Y at dStart is
                                // interpolated first, and then X is moved to the band's left edge.
                                if (gdbSta - dStaStart == 0)
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, pStart1.Z);
                                else
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + ((dStart - dStaStart)) * (1000 * dmScale / gdbLR) / (gdbSta - dStaStart) + varOriginBand1.Y, pStart1.Z);
                                pStart1 = new Point3d(varOriginBand1.X, pStart1.Y, pStart1.Z);
                                // The end point is the arc start at the full offset. Z is set to
                                // 0, unlike the branches that keep the previous Z.
                                pEnd1 = new Point3d(gdbSta - dStart + varOriginBand1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, 0);
                            }
                            else if (dStart > dStaStart && dStart < gdbSta)
                            {
                                // The in-spiral covers the whole view. Both ends are interpolated,
                                // at dStart and at dEnd, before X is set to the band edges.
                                if (gdbSta - dStaStart == 0)
                                {
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, pStart1.Z);
                                    pEnd1 = new Point3d(pEnd1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, pEnd1.Z);
                                }
                                else
                                {
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + (dStart - dStaStart) * (1000 * dmScale / gdbLR) / (gdbSta - dStaStart) + varOriginBand1.Y, pStart1.Z);
                                    pEnd1 = new Point3d(pEnd1.X, dscale / 2 + (dEnd - dStaStart) * (1000 * dmScale / gdbLR) / (gdbSta - dStaStart) + varOriginBand1.Y, pEnd1.Z);
                                }
                                pStart1 = new Point3d(varOriginBand1.X, pStart1.Y, 0);
                                pEnd1 = new Point3d(dEnd - dStart + varOriginBand1.X, pEnd1.Y, 0);
                            }
                            else
                                bdraw = false;
                            // The spiral labels are drawn only when the in-spiral has length.
                            // Otherwise the group begins directly with a curve, and only a BC
                            // label is placed at the start.
                            if (bdraw)
                            {
                                // The in-spiral segment is drawn once any of the three branches
                                // matched, whether or not labels follow.
                                Line linetmp = new Line(pStart1, pEnd1);
                                linetmp.Layer = strLayer;
                                linetmp.ColorIndex = color;
                                wd.Geometry.Draw(linetmp);
                                linetmp.Dispose();
                                double scsLength = 0;
                                scsLength = lac.Length;
                                // A positive in-spiral length gives A, L, KA and BC labels. A
                                // zero-length in-spiral gives only a BC label at the group start.
                                if (scsLength > 0)
                                {
                                    // The A label is rotated to the segment's slope in degrees. A
                                    // vertical segment, which has a zero X difference, makes this
                                    // division produce NaN or infinity.
                                    CMText scs = new CMText() { LayerName = strLayer, Color = (ushort)color, Angle = 180 * Math.Atan((pEnd1.Y - pStart1.Y) / (pEnd1.X - pStart1.X)) / Math.PI, Align = 8 };
                                    double dStaStart1 = lac.A;
                                    label = "A={0}";
                                    label = string.Format(label, dStaStart1.ToString("F3"));


                                    scs.TextString = label;
                                    scs.TextHeight = acrxEntryPoint.bandtxtheight;
                                    ptmp = new Point3d((pStart1.X + pEnd1.X) / 2, (pEnd1.Y + pStart1.Y) / 2, ptmp.Z);
                                    double mValue = (pEnd1.Y - pStart1.Y) / (pEnd1.X - pStart1.X);
                                    // This is the same normal offset as for standalone spirals:
                                    // 0.1 text heights along (-m, 1) / sqrt(1 + m²) from the
                                    // midpoint, giving the upper side.
                                    Point3d pTmp = new Point3d(ptmp.X - acrxEntryPoint.bandtxtheight * 0.1 * mValue / Math.Sqrt(1 + mValue * mValue), ptmp.Y + acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + mValue * mValue), ptmp.Z);

                                    scs.Location = pTmp;
                                    scs.Create(wd);
                                    CMText sLength = new CMText() { Color = (ushort)color, LayerName = strLayer, Align = 2, Angle = 180 * Math.Atan((pEnd1.Y - pStart1.Y) / (pEnd1.X - pStart1.X)) / Math.PI };
                                    label = "L={0}";
                                    label = string.Format(label, scsLength.ToString("F3"));


                                    sLength.TextString = label;
                                    sLength.TextHeight = acrxEntryPoint.bandtxtheight;
                                    // The L label is mirrored to the lower side of the in-spiral
                                    // line.
                                    pTmp = new Point3d(ptmp.X + acrxEntryPoint.bandtxtheight * 0.1 * mValue / Math.Sqrt(1 + mValue * mValue), ptmp.Y - acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + mValue * mValue), ptmp.Z);
                                    sLength.Location = pTmp;
                                    sLength.Create(wd);
                                    // KA marks the group start on the baseline and is drawn only
                                    // when that station lies in [dStart, dEnd).
                                    if (dStaStart >= dStart && dStaStart < dEnd)
                                    {
                                        CMText ctScsStartKA = new CMText();
                                        ctScsStartKA.LayerName = strLayer;
                                        ctScsStartKA.Color = (ushort)color;
                                        label = "KA={0}";
                                        label = string.Format(label, acrxEntryPoint.getAheadSta(dStaStart, ref stationEquations).ToString("F3"));

                                        ctScsStartKA.TextString = label;
                                        ctScsStartKA.TextHeight = acrxEntryPoint.bandtxtheight;
                                        // For left-hand groups, KA sits 0.1 text heights above the
                                        // baseline, and for right-hand groups below it, so it is
                                        // on the side away from the curve.
                                        if (gdbLR < 0)
                                        {
                                            ctScsStartKA.Align = 8;
                                            pTmp = new Point3d(pStart1.X, dscale / 2 + acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pTmp.Z);
                                        }
                                        else
                                        {
                                            ctScsStartKA.Align = 2;
                                            pTmp = new Point3d(pStart1.X, dscale / 2 - acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pTmp.Z);
                                        }
                                        ctScsStartKA.Location = pTmp;
                                        ctScsStartKA.Create(wd);
                                    }
                                    // BC is placed at the in-spiral's curved end, pEnd1. It is
                                    // shifted 0.1 text heights further from the baseline, downward
                                    // for left curves and upward for right curves.
                                    if (gdbSta >= dStart && gdbSta < dEnd)
                                    {
                                        CMText rowsScsStartBC = new CMText();
                                        rowsScsStartBC.Color = (ushort)color;
                                        rowsScsStartBC.LayerName = strLayer;
                                        label = "BC={0}";
                                        label = string.Format(label, acrxEntryPoint.getAheadSta(gdbSta, ref stationEquations).ToString("F3"));

                                        rowsScsStartBC.TextString = label;
                                        rowsScsStartBC.TextHeight = acrxEntryPoint.bandtxtheight;
                                        if (gdbLR < 0)
                                        {
                                            rowsScsStartBC.Align = 2;
                                            pTmp = new Point3d(pEnd1.X, pEnd1.Y - acrxEntryPoint.bandtxtheight * 0.1, pTmp.Z);
                                        }
                                        else
                                        {
                                            rowsScsStartBC.Align = 8;
                                            pTmp = new Point3d(pEnd1.X, pEnd1.Y + acrxEntryPoint.bandtxtheight * 0.1, pTmp.Z);
                                        }

                                        rowsScsStartBC.Location = pTmp;
                                        rowsScsStartBC.Create(wd);
                                    }
                                }
                                else
                                {
                                    // The group starts directly with the arc. BC takes the group
                                    // start station and is anchored at pStart1.X, 0.1 text heights
                                    // beyond the arc level.
                                    CMText rowsBC = new CMText();
                                    rowsBC.Color = (ushort)color;
                                    rowsBC.LayerName = strLayer;
                                    if (gdbLR < 0)
                                    {
                                        ptmp = new Point3d(pStart1.X, pEnd1.Y - acrxEntryPoint.bandtxtheight * 0.1, ptmp.Z);
                                        rowsBC.Align = 3;
                                    }
                                    else
                                    {
                                        ptmp = new Point3d(pStart1.X, pEnd1.Y + acrxEntryPoint.bandtxtheight * 0.1, ptmp.Z);
                                        rowsBC.Align = 9;

                                    }
                                    label = "BC={0}";
                                    label = string.Format(label, acrxEntryPoint.getAheadSta(dStaStart, ref stationEquations).ToString("F3"));

                                    rowsBC.TextString = label;
                                    rowsBC.TextHeight = acrxEntryPoint.bandtxtheight;
                                    rowsBC.Location = ptmp;
                                    rowsBC.Create(wd);
                                }
                            }
                            // Part 2 is the constant-radius arc, a horizontal line at the offset
                            // carrying the IP data block.
                            if (gdbSta >= dStart && gdbSta < dEnd)
                            {
                                // Part 2 uses the same three overlap cases. Both ends are always
                                // at the full offset, because the radius is constant.
                                pStart1 = new Point3d(gdbSta - dStart + varOriginBand1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, 0);
                                if (gdbSte >= dStart && gdbSte < dEnd)
                                {
                                    pEnd1 = new Point3d(gdbSte - dStart + varOriginBand1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, pEnd1.Z);
                                }
                                else
                                {
                                    // When the arc runs past the view, its end is clipped at the
                                    // band's right edge and stays at the same offset Y.
                                    pEnd1 = new Point3d(dEnd - dStart + varOriginBand1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, pEnd1.Z);
                                }
                            }
                            else if (gdbSte > dStart && gdbSte < dEnd)
                            {
                                pStart1 = new Point3d(varOriginBand1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, 0);
                                pEnd1 = new Point3d(gdbSte - dStart + varOriginBand1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, pEnd1.Z);
                            }
                            else if (dStart > gdbSta && dStart < gdbSte)
                            {
                                pStart1 = new Point3d(varOriginBand1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, 0);
                                pEnd1 = new Point3d(dEnd - dStart + varOriginBand1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, 0);
                            }
                            else
                                bdraw2 = false;
                            // bdraw2 is false only when the arc lies wholly outside the view. In
                            // that case no line and no IP block are drawn for this group.
                            if (bdraw2)
                            {
                                Line linetmp1 = new Line(pStart1, pEnd1);
                                linetmp1.Layer = strLayer;
                                linetmp1.ColorIndex = color;
                                wd.Geometry.Draw(linetmp1);
                                linetmp1.Dispose();
                                CMText scs = new CMText();
                                scs.Color = (ushort)color;
                                scs.LayerName = strLayer;
                                string str_x;
                                if (gdbLR < 0)
                                {
                                    str_x = "(L)";
                                    scs.Align = 8;
                                }
                                else
                                {
                                    str_x = "(R)";
                                    scs.Align = 2;
                                }
                                // These are the same arc fields as for a standalone arc. R is
                                // shown as the absolute value of gdbLR, with the side given by the
                                // (L)/(R) tag.
                                double IA = 0;
                                IA = hqa.DeflectedAngle;
                                double TL = 0;
                                TL = hqa.ExternalTangent;
                                double CL = 0;
                                CL = hqa.Length;
                                double SL = 0;
                                SL = hqa.ExternalSecant;
                                label = string.Empty;
                                strForm.Substring(2);

                                label = "IP.{0} {1}\nIA={2} R={3}\nTL={4} CL={5} SL={6}";

                                // isstart formatted with "D" prints as a plain integer, matching
                                // the standalone arc label.
                                scs.TextString = string.Format(label, isstart.ToString("D"), str_x, (IA).ToString("F3"), (Math.Abs(gdbLR)).ToString("F3"), (TL).ToString("F3"), (CL).ToString("F3"), (SL).ToString("F3"));
                                scs.TextHeight = acrxEntryPoint.bandtxtheight;
                                // The anchor is centred over the drawn arc segment. It sits 0.1
                                // text heights above the offset line, or below it for right-hand
                                // groups.
                                ptmp = new Point3d((pStart1.X + pEnd1.X) / 2, dscale / 2 + 1000 * dmScale / gdbLR + acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, ptmp.Z);
                                if (gdbLR > 0)
                                    ptmp = new Point3d(ptmp.X, dscale / 2 + 1000 * dmScale / gdbLR - acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, ptmp.Z);
                                scs.Location = ptmp;
                                scs.Create(wd);
                            }
                            // Part 3 is the outgoing spiral, from the arc end (offset) back down
                            // to the baseline at the group end. Its clipping mirrors Part 1 but
                            // interpolates from dStaEnd backwards.
                            if (gdbSte >= dStart && gdbSte < dEnd)
                            {
                                // The out-spiral starts at the arc end at the full offset. If the
                                // group end is inside the view, the line drops to the baseline
                                // there.
                                pStart1 = new Point3d(gdbSte - dStart + varOriginBand1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, 0);
                                if (dStaEnd >= dStart && dStaEnd < dEnd)
                                {
                                    pEnd1 = new Point3d(dStaEnd - dStart + varOriginBand1.X, dscale / 2 + varOriginBand1.Y, pEnd1.Z);
                                }
                                else
                                {
                                    pEnd1 = new Point3d(dEnd - dStart + varOriginBand1.X, pEnd1.Y, pEnd1.Z);
                                    // With a zero-length out-spiral, the clipped end sits on the
                                    // baseline. Otherwise Y is interpolated back from dStaEnd.
                                    if (dStaEnd - gdbSte == 0)
                                        pEnd1 = new Point3d(pEnd1.X, dscale / 2 + varOriginBand1.Y, pEnd1.Z);
                                    else
                                        pEnd1 = new Point3d(pEnd1.X, dscale / 2 + (dStaEnd - dEnd) * (1000 * dmScale / gdbLR) / (dStaEnd - gdbSte) + varOriginBand1.Y, pEnd1.Z);
                                }
                            }
                            else if (dStaEnd > dStart && dStaEnd < dEnd)
                            {
                                // The out-spiral starts left of the view. Y at dStart is
                                // interpolated from the group end, and then X is set to the band's
                                // left edge.
                                if (dStaEnd - gdbSte == 0)
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, pStart1.Z);
                                else
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + (dStaEnd - dStart) * (1000 * dmScale / gdbLR) / (dStaEnd - gdbSte) + varOriginBand1.Y, pStart1.Z);
                                pStart1 = new Point3d(varOriginBand1.X, pStart1.Y, 0);
                                // The line ends at the group end on the baseline, with Z set to 0.
                                pEnd1 = new Point3d(dStaEnd - dStart + varOriginBand1.X, dscale / 2 + varOriginBand1.Y, 0);
                            }
                            else if (dStart > gdbSte && dEnd < dStaEnd)
                            {
                                // The out-spiral covers the view. Both ends are interpolated from
                                // dStaEnd, so Y falls from dStart to dEnd toward the baseline.
                                if (dStaEnd - gdbSte == 0)
                                {
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, pStart1.Z);
                                    pEnd1 = new Point3d(pEnd1.X, dscale / 2 + 1000 * dmScale / gdbLR + varOriginBand1.Y, pEnd1.Z);
                                }
                                else
                                {
                                    pStart1 = new Point3d(pStart1.X, dscale / 2 + (dStaEnd - dStart) * (1000 * dmScale / gdbLR) / (dStaEnd - gdbSte) + varOriginBand1.Y, pStart1.Z);
                                    pEnd1 = new Point3d(pEnd1.X, dscale / 2 + (dStaEnd - dEnd) * (1000 * dmScale / gdbLR) / (dStaEnd - gdbSte) + varOriginBand1.Y, pEnd1.Z);
                                }
                                pStart1 = new Point3d(varOriginBand1.X, pStart1.Y, 0);
                                pEnd1 = new Point3d(dEnd - dStart + varOriginBand1.X, pEnd1.Y, 0);
                            }

                            else
                                bdraw3 = false;
                            if (bdraw3)
                            {
                                // The out-spiral segment is drawn whenever bdraw3 is still true,
                                // before its labels.
                                Line linetmp4 = new Line(pStart1, pEnd1);
                                linetmp4.Layer = strLayer;
                                linetmp4.ColorIndex = color;
                                wd.Geometry.Draw(linetmp4);
                                linetmp4.Dispose();
                                double scsLengthO = 0;
                                scsLengthO = loa.Length;
                                // With a zero-length out-spiral, only an EC label at the group end
                                // is placed. Otherwise the A and L labels go along the spiral,
                                // plus EC at the arc end and KE at the group end, each drawn only
                                // when it falls inside [dStart, dEnd).
                                if (scsLengthO > 0)
                                {
                                    // The A label for the out-spiral uses the spiral parameter as
                                    // returned, rotated to the segment's slope and placed on its
                                    // upper side.
                                    CMText scs = new CMText() { Color = (ushort)color, LayerName = strLayer, Angle = 180 * Math.Atan((pEnd1.Y - pStart1.Y) / (pEnd1.X - pStart1.X)) / Math.PI, Align = 8 };

                                    double dStaStart1 = loa.A;


                                    label = "A={0}";
                                    label = string.Format(label, dStaStart1.ToString("F3"));

                                    scs.TextString = label;
                                    scs.TextHeight = acrxEntryPoint.bandtxtheight;
                                    ptmp = new Point3d((pStart1.X + pEnd1.X) / 2, (pEnd1.Y + pStart1.Y) / 2, ptmp.Z);
                                    double mValue = (pEnd1.Y - pStart1.Y) / (pEnd1.X - pStart1.X);
                                    Point3d pTmp = new Point3d(ptmp.X - acrxEntryPoint.bandtxtheight * 0.1 * mValue / Math.Sqrt(1 + mValue * mValue), ptmp.Y + acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + mValue * mValue), ptmp.Z);

                                    scs.Location = pTmp;
                                    scs.Create(wd);
                                    CMText sLength = new CMText() { Color = (ushort)color, LayerName = strLayer, Align = 2, Angle = 180 * Math.Atan((pEnd1.Y - pStart1.Y) / (pEnd1.X - pStart1.X)) / Math.PI };


                                    label = "L={0}";
                                    label = string.Format(label, scsLengthO.ToString("F3"));
                                    sLength.TextString = label;
                                    sLength.TextHeight = acrxEntryPoint.bandtxtheight;
                                    pTmp = new Point3d(ptmp.X + acrxEntryPoint.bandtxtheight * 0.1 * mValue / Math.Sqrt(1 + mValue * mValue), ptmp.Y - acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + mValue * mValue), ptmp.Z);
                                    sLength.Location = pTmp;
                                    sLength.Create(wd);
                                    // EC marks the arc end at the out-spiral's curved start,
                                    // pStart1. It is pushed 0.1 text heights further from the
                                    // baseline.
                                    if (gdbSte >= dStart && gdbSte < dEnd)
                                    {
                                        CMText rowsScsStartEC = new CMText();
                                        rowsScsStartEC.Color = (ushort)color;
                                        rowsScsStartEC.LayerName = strLayer;
                                        label = "EC={0}";
                                        label = string.Format(label, acrxEntryPoint.getAheadSta(gdbSte, ref stationEquations).ToString("F3"));

                                        rowsScsStartEC.TextString = label;
                                        rowsScsStartEC.TextHeight = acrxEntryPoint.bandtxtheight;
                                        if (gdbLR < 0)
                                        {
                                            rowsScsStartEC.Align = 2;
                                            pTmp = new Point3d(pStart1.X, pStart1.Y - acrxEntryPoint.bandtxtheight * 0.1, pTmp.Z);
                                        }
                                        else
                                        {
                                            rowsScsStartEC.Align = 8;
                                            pTmp = new Point3d(pStart1.X, pStart1.Y + acrxEntryPoint.bandtxtheight * 0.1, pTmp.Z);
                                        }
                                        rowsScsStartEC.Location = pTmp;
                                        rowsScsStartEC.Create(wd);
                                    }
                                    // KE marks the group end on the baseline, placed on the side
                                    // away from the curve, just as KA is at the start.
                                    if (dStaEnd >= dStart && dStaEnd < dEnd)
                                    {
                                        CMText rowsScsStartKE = new CMText();
                                        rowsScsStartKE.Color = (ushort)color;
                                        rowsScsStartKE.LayerName = strLayer;
                                        label = "KE={0}";
                                        label = string.Format(label, acrxEntryPoint.getAheadSta(dStaEnd, ref stationEquations).ToString("F3"));

                                        rowsScsStartKE.TextString = label;
                                        rowsScsStartKE.TextHeight = acrxEntryPoint.bandtxtheight;
                                        if (gdbLR < 0)
                                        {
                                            rowsScsStartKE.Align = 8;
                                            pTmp = new Point3d(pEnd1.X, dscale / 2 + acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pTmp.Z);
                                        }
                                        else
                                        {
                                            rowsScsStartKE.Align = 2;
                                            pTmp = new Point3d(pEnd1.X, dscale / 2 - acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, pTmp.Z);
                                        }
                                        rowsScsStartKE.Location = pTmp;
                                        rowsScsStartKE.Create(wd);
                                    }
                                }
                                else
                                {
                                    // With no out-spiral, EC takes the group end station and is
                                    // placed at pEnd1, which is the clipped or actual end of this
                                    // segment.
                                    CMText rowsEC = new CMText();
                                    rowsEC.Color = (ushort)color;
                                    rowsEC.LayerName = strLayer;
                                    if (gdbLR < 0)
                                    {
                                        ptmp = new Point3d(pEnd1.X, pEnd1.Y - acrxEntryPoint.bandtxtheight * 0.1, ptmp.Z);
                                        rowsEC.Align = 1;
                                    }
                                    else
                                    {
                                        ptmp = new Point3d(pEnd1.X, pEnd1.Y + acrxEntryPoint.bandtxtheight * 0.1, ptmp.Z);
                                        rowsEC.Align = 7;
                                    }

                                    label = "EC={0}";
                                    label = string.Format(label, acrxEntryPoint.getAheadSta(dStaEnd, ref stationEquations).ToString("F3"));

                                    rowsEC.TextString = label;
                                    rowsEC.TextHeight = acrxEntryPoint.bandtxtheight;
                                    rowsEC.Location = ptmp;
                                    rowsEC.Create(wd);
                                }
                            }

                        }

                    }
                }
                // The index advances after every entity, whatever its type, so the loop visits
                // each position once.
                mcount++;
            }

        }
    }
}
