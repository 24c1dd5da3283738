/*
 * Draws a curvature band for a profile view. Each horizontal alignment element gets a line whose
 * height above the band's middle line grows with its curvature, plus radius, clothoid parameter
 * and length labels and station markers at element joints. DrawHeimen first converts the view's
 * start and end stations, reads the band height, styles and layer, and places the band origin. It
 * then makes one pass over the alignment entities to choose the scale factor maxRadius, and a
 * second pass that draws each tangent, arc, spiral or spiral-curve-spiral group that overlaps the
 * station window. Stations map to X one to one from the origin, and a radius R is drawn at 1000 *
 * maxRadius / R above the middle line, with the sign set by turn direction. The text height and
 * format read from the band style are stored on the AcrxEntryPoint instance before any label is
 * made, and every label reads its height back from there.
 */
using System;
using Autodesk.AECC.Interop.Land;
using AeccCustomDraw.Logic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.DatabaseServices;

namespace AeccCustomDraw
{
    public partial class AcrxEntryPoint : Autodesk.AutoCAD.GraphicsInterface.DrawableOverrule
    {
        #region Heimen - 平面図

        /// <summary>
        /// Draws the band at nBandIndex of profileView into wd. All X values are station offsets
        /// from the origin's X, and all heights are measured from the origin's Y. titletxt is
        /// passed on by ref to getBandCommonStyle, so anything written to it there stays inside
        /// this method. Is2009 chooses between placing the origin from view coordinates and drawing
        /// the band frame.
        /// </summary>
        private static void DrawHeimen(
            AeccDisplayOrientation viewMode,
            IAeccProfileView profileView,
            int nBandIndex,
            Point3d varOriginBand,
            string titletxt,
            bool Is2009,
            WorldDraw wd,
            AcrxEntryPoint acrxEntryPoint)
        {
            // The view's parent alignment supplies both the entities drawn and the station
            // equations that every station conversion below takes by ref.
            var vPV = profileView;
            var alignment = vPV.Parent;
            var varStationEquation = alignment.StationEquations;
            double dStart, dEnd;
            // The starting value of 50 is always replaced at the processunits call. dscale is the
            // band height in drawing units. It sets the middle line at dscale / 2 and the marker
            // radius at dscale * 1.5 / 20, for example 10 and 1.5 when dscale is 20.
            double dscale = 50.0;

            dStart = vPV.StationStart;
            dEnd = vPV.StationEnd;

            // These two calls pass false and their return values are not kept; only the calls
            // after them change dStart and dEnd. All four calls take the equations by ref, so
            // anything they change there is seen by the calls that follow.
            acrxEntryPoint.getBackSta(dEnd, ref varStationEquation, false);
            acrxEntryPoint.getBackSta1(dStart, ref varStationEquation, false);

            // From here dStart and dEnd are the window limits that every entity station is
            // compared with. A station s is drawn at X = s - dStart + origin X, so with dStart
            // 100, a joint at station 250 lies 150 units to the right of the origin.
            dStart = acrxEntryPoint.getBackSta1(dStart, ref varStationEquation);
            dEnd = acrxEntryPoint.getBackSta(dEnd, ref varStationEquation);

            // Working copy of the origin, which the Is2009 branch or DrawObiFrame may move. Every
            // point below is placed from this copy, not from varOriginBand.
            Point3d varOriginBand1 = varOriginBand;

            // The height comes from the style of the band item at nBandIndex. processunits turns
            // it into dscale, so the band's drawn height and the curvature scale both follow the
            // style.
            double bandheight = ((IAeccBandStyle)((IAeccProfileViewBandSetItem)
                ((IAeccProfileViewBandSet)vPV.BandSet).Item(nBandIndex)).BandStyle).Height;

            dscale = acrxEntryPoint.processunits(bandheight);

            IAeccDisplayStyle pDispStyleArcCurve = null;
            IAeccDisplayStyle pDispStyleDataLine = null;
            IAeccDisplayStyle pDispStyleGridText = null;
            IAeccBandTitleStyle pTitleStyle = null;
            IAeccProfile pProfileProfile = null;
            IAeccProfile pProfileSurface = null;

            string layerName = string.Empty;

            // getBandCommonStyle fills the style references by ref. Only the grid text style is
            // read afterwards, for the layer that every line, text and marker below is put on, so
            // that reference must come back non-null.
            acrxEntryPoint.getBandCommonStyle(profileView, nBandIndex,
                ref pDispStyleArcCurve, ref pDispStyleDataLine,
                ref pDispStyleGridText, ref pTitleStyle, ref titletxt,
                ref pProfileProfile, ref pProfileSurface);
            layerName = pDispStyleGridText.Layer;

            // With Is2009, the origin X moves to the X of station dStart at elevation 0 in the
            // profile view, and the origin keeps its Y and Z. Otherwise DrawObiFrame draws the
            // band frame with obiAll and may move the origin through its ref argument.
            if (Is2009)
            {
                double x, y;
                object hor;
                profileView.FindXYAtStationAndElevation(dStart, 0, out x, out y, out hor);
                varOriginBand1 = new Point3d(x, varOriginBand1.Y, varOriginBand1.Z);
            }
            else
            {
                acrxEntryPoint.DrawObiFrame(profileView, nBandIndex, ref varOriginBand1, wd, (int)ObiItem.obiAll);
            }

            // Colour 256 and the instance's current text height and format are defaults that
            // getBandStyle may overwrite for the horizontalgeometry band. Writing the results back
            // to the instance matters, because every label below reads bandtxtheight from the
            // instance rather than from txtHeight.
            int iColor = 256;
            double txtHeight = acrxEntryPoint.bandtxtheight;
            string dbstrForm = acrxEntryPoint.dbstrForm;

            acrxEntryPoint.getBandStyle(profileView, "horizontalgeometry",
                acrxEntryPoint.bandName, ref iColor, ref txtHeight, ref dbstrForm);
            acrxEntryPoint.bandtxtheight = txtHeight;
            acrxEntryPoint.dbstrForm = dbstrForm;

            // preEnt and aftEnt hold the neighbours of the entity being drawn. Each use below
            // first sets them to null and looks them up again, so a neighbour found for an earlier
            // entity is never reused.
            IAeccAlignmentEntity preEnt = null;
            IAeccAlignmentEntity aftEnt = null;
            int endEntType = 0;
            int startEntType = 0;

            var entities = alignment.Entities;
            int cnt = 0;
            int i = 0;
            // First pass. maxRadius starts at 10 and is halved until every arc radius, whether a
            // lone arc or the arc in a spiral-curve-spiral group, meets |r| >= 2000 * maxRadius /
            // (0.9 * dscale). That keeps each drawn offset 1000 * maxRadius / r within 0.45 *
            // dscale, which is inside half the band with a margin. Example: with dscale 20 and a
            // smallest radius of 300, maxRadius goes 10, 5, 2.5 and then stops, since 2000 * 2.5 /
            // 18 is about 278; the offset is then about 8.3 against a half height of 10.
            double maxRadius = 10;
            cnt = entities.Count;
            // maxRadius only decreases, so the smallest radius anywhere on the alignment sets it,
            // even when that curve lies outside the window. Lone spirals are not tested here.
            for (i = 0; i < cnt; i++)
            {
                var entItem = entities.Item(i);
                var type = entItem.Type;
                if (type == AeccAlignmentEntityType.aeccArc)
                {
                    var pArcCurve = (IAeccAlignmentArc)entItem;
                    if (pArcCurve is not null)
                    {
                        double r = 0.0;
                        r = pArcCurve.Radius;
                        // The test uses Math.Abs, so left and right arcs count alike. For the same
                        // reason, the signed R used later always gives an offset within the 0.45 *
                        // dscale bound.
                        while (Math.Abs(r) < 1000 * maxRadius * 2 / (dscale * 9 / 10))
                        {
                            maxRadius = maxRadius / 2;
                        }
                    }
                }
                else if (type == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup)
                {
                    // For a group, only the arc's radius takes part in the halving. The spiral
                    // lengths and parameters read here do not change maxRadius.
                    var pSCSCurve = (IAeccAlignmentSCSGroup)entItem;
                    var pArc = pSCSCurve.Arc;
                    var pSpiralIn = pSCSCurve.SpiralIn;
                    var pSpiralOut = pSCSCurve.SpiralOut;
                    double inlen = pSpiralIn.Length;
                    double ina = pSpiralIn.A;
                    double outlen = pSpiralOut.Length;
                    double outa = pSpiralOut.A;

                    if (pArc is not null)
                    {
                        double r = 0.0;
                        r = pArc.Radius;
                        while (Math.Abs(r) < 1000 * maxRadius * 2 / (dscale * 9 / 10))
                        {
                            maxRadius = maxRadius / 2;
                        }
                    }
                }
            }

            double dCurveStart, dCurveEnd;
            dCurveStart = 0.0;
            dCurveEnd = 0.0;

            Point3d sp, ep, tsp, tep, dp;
            sp = new Point3d();

            tsp = new Point3d();
            tep = new Point3d();
            dp = new Point3d();
            ep = new Point3d();

            // Before the second pass, dp and ep start on the middle line at the origin. These
            // points, like sp, tsp and tep, carry over from one entity to the next. A branch that
            // sets only X keeps the Y and Z of an earlier pass, which is why each drawing block
            // resets the heights it needs.
            dp = new Point3d(varOriginBand1.X, dscale / 2 + varOriginBand1.Y, varOriginBand1.Z);
            ep = new Point3d(varOriginBand1.X, dscale / 2 + varOriginBand1.Y, 0.0);

            // Second pass. Each entity is clipped to the window [dStart, dEnd] by the same three
            // cases: it starts inside the window; it starts before the window and ends inside it;
            // or the window lies wholly inside it. An entity that matches none of these draws no
            // base line and no labels.
            for (i = 0; i < cnt; i++)
            {
                var entItem = entities.Item(i);
                var type = entItem.Type;
                if (type == AeccAlignmentEntityType.aeccTangent)
                {
                    var pLine = (IAeccAlignmentTangent)entItem;
                    if (pLine is not null)
                    {
                        // A tangent has no curvature, so it is drawn only on the middle line, with
                        // R=∞ above it and its length below.
                        dCurveStart = pLine.StartingStation;
                        dCurveEnd = pLine.EndingStation;

                        bool bSet = false;
                        // Case one: the tangent starts inside the window. dp goes at its start,
                        // and ep goes at its end or at the window end when the tangent runs past
                        // it. Example: window 100..300 and tangent 250..400 give dp at X 150 and
                        // ep at X 200 from the origin.
                        if (dCurveStart >= dStart && dCurveStart < dEnd)
                        {
                            dp = new Point3d(dCurveStart - dStart + varOriginBand1.X, dp.Y, dp.Z);
                            if (dCurveEnd >= dStart && dCurveEnd <= dEnd)
                            {
                                ep = new Point3d(dp.X + dCurveEnd - dCurveStart, ep.Y, ep.Z);
                            }
                            else
                            {
                                ep = new Point3d(dp.X + dEnd - dCurveStart, ep.Y, ep.Z);
                            }
                            bSet = true;
                        }
                        else
                        {
                            // The tangent starts before the window. If it ends strictly inside,
                            // the line runs from the origin to its end. If dStart lies strictly
                            // inside the tangent, the line spans the full width dEnd - dStart.
                            if (dCurveEnd > dStart && dCurveEnd < dEnd)
                            {
                                bSet = true;
                                dp = new Point3d(varOriginBand1.X, dp.Y, dp.Z);
                                ep = new Point3d(dp.X + dCurveEnd - dStart, ep.Y, ep.Z);
                            }
                            else if (dStart > dCurveStart && dStart < dCurveEnd)
                            {
                                bSet = true;
                                dp = new Point3d(varOriginBand1.X, dp.Y, dp.Z);
                                ep = new Point3d(dp.X + dEnd - dStart, ep.Y, ep.Z);
                            }
                            else
                            {
                                bSet = false;
                            }
                        }
                        if (bSet)
                        {
                            // Both ends are put back on the middle line, because dp and ep may
                            // still hold curvature heights from an earlier arc or spiral.
                            ep = new Point3d(ep.X, dscale / 2 + varOriginBand1.Y, ep.Z);
                            dp = new Point3d(dp.X, dscale / 2 + varOriginBand1.Y, dp.Z);
                            // Neighbours are found by entity id. The before id only has to be
                            // positive, while the after id must also be no larger than the entity
                            // count.
                            int nPre = 0;
                            nPre = pLine.EntityBefore;
                            int nAft = 0;
                            nAft = pLine.EntityAfter;
                            preEnt = null;
                            aftEnt = null;
                            if (nPre > 0)
                            {
                                preEnt = entities.EntityAtId(nPre);
                            }
                            if (nAft <= cnt && nAft > 0)
                            {
                                aftEnt = entities.EntityAtId(nAft);
                            }

                            sp = new Point3d(dp.X, dp.Y, dp.Z);
                            tsp = new Point3d(ep.X, ep.Y, ep.Z);

                            // Where the tangent meets an arc or a group and that joint lies within
                            // the window, the line is shortened by the marker radius dscale * 1.5
                            // / 20. It then stops at the edge of the station marker at that joint
                            // instead of running through it. With dscale 20 the cut is 1.5 units.
                            if (preEnt is not null)
                            {
                                var type1 = preEnt.Type;
                                if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup ||
                                   type1 == AeccAlignmentEntityType.aeccArc)
                                {
                                    if (dCurveStart >= dStart && dCurveStart <= dEnd)
                                    {
                                        sp = new Point3d(sp.X + dscale * 1.5 / 20, sp.Y, sp.Z);
                                    }
                                }
                            }
                            if (aftEnt is not null)
                            {
                                var type1 = aftEnt.Type;
                                if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup ||
                                     type1 == AeccAlignmentEntityType.aeccArc)
                                {
                                    // At the far end, the test checks that the tangent's station
                                    // range overlaps the window, rather than that its end station
                                    // lies inside it.
                                    if (dCurveEnd >= dStart && dCurveStart <= dEnd)
                                    {
                                        tsp = new Point3d(tsp.X - dscale * 1.5 / 20, tsp.Y, tsp.Z);
                                    }
                                }
                            }

                            Line straightLine = new Line(sp, tsp);
                            straightLine.Layer = layerName;
                            straightLine.ColorIndex = iColor;
                            wd.Geometry.Draw(straightLine);


                            // Both labels are centred on the midpoint of the unshortened span from
                            // dp to ep. They sit 0.1 text height above and below the middle line,
                            // with Align 8 for the upper label and Align 2 for the lower.
                            CMText pText = new CMText { LayerName = layerName, Color = (UInt16)iColor, Align = 8, TextString = "R=∞", TextHeight = acrxEntryPoint.bandtxtheight };
                            tep = new Point3d((dp.X + ep.X) / 2, dp.Y + acrxEntryPoint.bandtxtheight * 0.1, 0);
                            pText.Location = tep;
                            pText.Create(wd);

                            CMText pText4 = new CMText { LayerName = layerName, Color = (UInt16)iColor, Align = 2 };
                            double L = 0.0;
                            L = pLine.Length;
                            // The length is printed with three decimals, so 123.4567 prints as
                            // L=123.457.
                            string LstrForm = string.Format("L={0:F3}", L);
                            pText4.TextString = LstrForm;
                            pText4.TextHeight = acrxEntryPoint.bandtxtheight;
                            tep = new Point3d(tep.X, dp.Y - acrxEntryPoint.bandtxtheight * 0.1, tep.Z);
                            pText4.Location = tep;
                            pText4.Create(wd);
                        }
                    }
                }
                else if (type == AeccAlignmentEntityType.aeccArc)
                {
                    var pArcCurve = (IAeccAlignmentArc)entItem;
                    if (pArcCurve is not null)
                    {
                        // R keeps the radius for clockwise arcs and is negated for
                        // counterclockwise ones. The offset 1000 * maxRadius / R therefore puts
                        // clockwise arcs above the middle line and counterclockwise arcs below it.
                        // With maxRadius 2.5 and a radius of 500, the curvature line is 5 units
                        // above or below.
                        double R = 0;
                        R = pArcCurve.Radius;
                        dCurveStart = pArcCurve.StartingStation;
                        dCurveEnd = pArcCurve.EndingStation;
                        if (!pArcCurve.Clockwise)
                        {
                            R = -1 * R;
                        }
                        bool bSet = false;
                        // Case one: the arc starts inside the window.
                        if (dCurveStart >= dStart && dCurveStart < dEnd)
                        {
                            dp = new Point3d(dCurveStart - dStart + varOriginBand1.X, dp.Y, dp.Z);
                            if (dCurveEnd >= dStart && dCurveEnd <= dEnd)
                            {
                                // When the arc also ends inside the window, a vertical is drawn at
                                // its end station, from the offset height down to the middle line.
                                ep = new Point3d(dp.X + dCurveEnd - dCurveStart, ep.Y, ep.Z);

                                tsp = new Point3d(dCurveEnd - dStart + varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, tsp.Z);
                                tep = new Point3d(tsp.X, dscale / 2 + varOriginBand1.Y, tsp.Z);
                                startEntType = 0; endEntType = 0;
                                startEntType = pArcCurve.EntityBefore; endEntType = pArcCurve.EntityAfter;

                                preEnt = null;
                                aftEnt = null;
                                if (startEntType > 0)
                                {
                                    preEnt = entities.EntityAtId(startEntType);
                                }
                                if (endEntType <= cnt && endEntType > 0)
                                {
                                    aftEnt = entities.EntityAtId(endEntType);
                                }
                                // A missing neighbour defaults to the arc type, so it never blocks
                                // the vertical. The vertical is left out only when either
                                // neighbour is a lone spiral, which draws its own sloped line
                                // between the middle line and the curved-end height.
                                var bstartType1 = AeccAlignmentEntityType.aeccArc;
                                var bendType1 = AeccAlignmentEntityType.aeccArc;
                                if (preEnt is not null)
                                {
                                    bstartType1 = preEnt.Type;
                                }
                                if (aftEnt is not null)
                                {
                                    bendType1 = aftEnt.Type;
                                }
                                if (bstartType1 != AeccAlignmentEntityType.aeccSpiral &&
                                    bendType1 != AeccAlignmentEntityType.aeccSpiral)
                                {

                                    Line curveLine = new Line(tsp, tep);
                                    curveLine.Layer = layerName;
                                    curveLine.ColorIndex = iColor;
                                    wd.Geometry.Draw(curveLine);
                                }
                            }
                            else
                            {
                                // When the arc runs past the window, ep stops at the window end
                                // and no end vertical is drawn.
                                ep = new Point3d(dp.X + dEnd - dCurveStart, ep.Y, ep.Z);
                            }
                            bSet = true;
                            // A start vertical is always considered in this case, under the same
                            // rule of no spiral on either side.
                            tsp = new Point3d(dp.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, tsp.Z);
                            tep = new Point3d(dp.X, dscale / 2 + varOriginBand1.Y, tep.Z);
                            startEntType = 0; endEntType = 0;
                            startEntType = pArcCurve.EntityBefore; endEntType = pArcCurve.EntityAfter;

                            preEnt = null;
                            aftEnt = null;
                            if (startEntType > 0)
                            {
                                preEnt = entities.EntityAtId(startEntType);
                            }
                            if (endEntType <= cnt && endEntType > 0)
                            {
                                aftEnt = entities.EntityAtId(endEntType);
                            }
                            var bstartType = AeccAlignmentEntityType.aeccArc;
                            var bendType = AeccAlignmentEntityType.aeccArc;
                            if (preEnt is not null)
                            {
                                bstartType = preEnt.Type;
                            }
                            if (aftEnt is not null)
                            {
                                bendType = aftEnt.Type;
                            }
                            if (bstartType != AeccAlignmentEntityType.aeccSpiral &&
                                    bendType != AeccAlignmentEntityType.aeccSpiral)
                            {
                                Line curveLine = new Line(tsp, tep);
                                curveLine.Layer = layerName;
                                curveLine.ColorIndex = iColor;
                                wd.Geometry.Draw(curveLine);
                            }

                            // Start marker. nHatchType is 0 after a tangent, 1 after a group or an
                            // arc, and stays 0 for any other type. The marker is made only when
                            // the value is 0 and the neighbour is not a spiral, so it appears
                            // after a tangent or after a type not tested here. Its text is the
                            // station passed through getAheadSta and formatted by sokudenview.
                            int nStartEntity = 0;
                            nStartEntity = pArcCurve.EntityBefore;
                            preEnt = null;
                            if (nStartEntity > 0)
                            {
                                preEnt = entities.EntityAtId(nStartEntity);
                            }
                            if (preEnt is not null)
                            {
                                var type1 = preEnt.Type;

                                int nHatchType = 0;

                                if (type1 == AeccAlignmentEntityType.aeccTangent)
                                {
                                    nHatchType = 0;
                                }
                                else if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup ||
                                    type1 == AeccAlignmentEntityType.aeccArc)
                                {
                                    nHatchType = 1;
                                }
                                if (nHatchType == 0)
                                {
                                    if (type1 != AeccAlignmentEntityType.aeccSpiral)
                                    {

                                        HatchedCircleMarker acGPCirLineHM = new HatchedCircleMarker { LayerName = layerName, Color = (UInt16)iColor };
                                        string chainageString = acrxEntryPoint.sokudenview(acrxEntryPoint.getAheadSta(dCurveStart, ref varStationEquation));
                                        acGPCirLineHM.TextString = chainageString;

                                        // The marker circle has the same radius that the base
                                        // lines are shortened by, and it is placed on the middle
                                        // line at the joint station. LineLength is half the band
                                        // height.
                                        acGPCirLineHM.Radius = dscale * 1.5 / 20;
                                        acGPCirLineHM.HatchType = nHatchType;
                                        acGPCirLineHM.LineLength = dscale / 2;

                                        acGPCirLineHM.TextHeight = acrxEntryPoint.bandtxtheight;
                                        acGPCirLineHM.Outpos = new Point3d(dCurveStart - dStart + varOriginBand1.X,
                                            dscale / 2 + varOriginBand1.Y, 0.0);

                                        // Each marker is given a new, unsaved BlockTableRecord
                                        // before Create.
                                        acGPCirLineHM.BlockTableRecord = new BlockTableRecord();
                                        acGPCirLineHM.Create(wd);
                                    }
                                }
                            }

                        }
                        else if (dCurveEnd > dStart && dCurveEnd < dEnd)
                        {
                            // Case two: the arc starts before the window and ends inside it. The
                            // line starts at the origin, and only the end vertical is considered,
                            // under the same spiral rule.
                            bSet = true;
                            dp = new Point3d(varOriginBand1.X, dp.Y, dp.Z);
                            ep = new Point3d(dp.X + dCurveEnd - dStart, ep.Y, ep.Z);
                            tsp = new Point3d(dCurveEnd - dStart + varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, tsp.Z);
                            tep = new Point3d(tsp.X, dscale / 2 + varOriginBand1.Y, tep.Z);
                            startEntType = 0; endEntType = 0;
                            startEntType = pArcCurve.EntityBefore; endEntType = pArcCurve.EntityAfter;

                            preEnt = null;
                            aftEnt = null;
                            if (startEntType > 0)
                            {
                                preEnt = entities.EntityAtId(startEntType);
                            }
                            if (endEntType <= cnt && endEntType > 0)
                            {
                                aftEnt = entities.EntityAtId(endEntType);
                            }
                            var bstartType = AeccAlignmentEntityType.aeccArc;
                            var bendType = AeccAlignmentEntityType.aeccArc;
                            if (preEnt is not null)
                            {
                                bstartType = preEnt.Type;
                            }
                            if (aftEnt is not null)
                            {
                                bendType = aftEnt.Type;
                            }
                            if (bstartType != AeccAlignmentEntityType.aeccSpiral &&
                                    bendType != AeccAlignmentEntityType.aeccSpiral)
                            {
                                Line curveLine = new Line(tsp, tep);
                                curveLine.Layer = layerName;
                                curveLine.ColorIndex = iColor;
                                wd.Geometry.Draw((curveLine));
                            }
                        }
                        else if (dStart > dCurveStart && dStart < dCurveEnd)
                        {
                            // Case three: the window lies wholly inside the arc. The line spans
                            // the full width, with no verticals and no start marker.
                            bSet = true;
                            dp = new Point3d(varOriginBand1.X, dp.Y, dp.Z);
                            ep = new Point3d(dp.X + dEnd - dStart, ep.Y, ep.Z);
                        }
                        else
                        {
                            bSet = false;
                        }
                        // The end marker is handled apart from the three cases. When the arc end
                        // lies within [dStart, dEnd] and a next entity exists and is not a spiral,
                        // the marker gets hatch type 2 before a tangent, 1 before a group or an
                        // arc, and 0 otherwise.
                        if (dCurveEnd >= dStart && dCurveEnd <= dEnd)
                        {
                            int nEnd = 0;
                            nEnd = pArcCurve.EntityAfter;
                            aftEnt = null;
                            if (nEnd > 0 && nEnd <= cnt)
                            {
                                aftEnt = entities.EntityAtId(nEnd);
                            }
                            if (aftEnt is not null)
                            {
                                var type1 = aftEnt.Type;

                                int nHatchType = 0;

                                if (type1 == AeccAlignmentEntityType.aeccTangent)
                                {
                                    nHatchType = 2;
                                }
                                else if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup ||
                                    type1 == AeccAlignmentEntityType.aeccArc)
                                {
                                    nHatchType = 1;
                                }

                                if (type1 != AeccAlignmentEntityType.aeccSpiral)
                                {
                                    HatchedCircleMarker acGPCirLineHM = new HatchedCircleMarker { LayerName = layerName, Color = (UInt16)iColor };
                                    string chainageString = acrxEntryPoint.sokudenview(acrxEntryPoint.getAheadSta(dCurveEnd, ref varStationEquation));
                                    acGPCirLineHM.TextString = chainageString;

                                    acGPCirLineHM.Radius = dscale * 1.5 / 20;
                                    acGPCirLineHM.HatchType = nHatchType;
                                    acGPCirLineHM.LineLength = dscale / 2;

                                    acGPCirLineHM.TextHeight = acrxEntryPoint.bandtxtheight;
                                    acGPCirLineHM.Outpos = new Point3d(dCurveEnd - dStart + varOriginBand1.X,
                                        dscale / 2 + varOriginBand1.Y, 0.0);

                                    acGPCirLineHM.BlockTableRecord = new BlockTableRecord();
                                    acGPCirLineHM.Create(wd);

                                }
                            }
                        }
                        if (bSet)
                        {
                            // Any overlapping case draws the base and curvature lines, with both
                            // ends put back on the middle line first.
                            ep = new Point3d(ep.X, dscale / 2 + varOriginBand1.Y, ep.Z);
                            dp = new Point3d(dp.X, dscale / 2 + varOriginBand1.Y, dp.Z);
                            int nPre = 0;
                            nPre = pArcCurve.EntityBefore;
                            int nAft = 0;
                            nAft = pArcCurve.EntityAfter;
                            preEnt = null;
                            aftEnt = null;
                            if (nPre > 0)
                            {
                                preEnt = entities.EntityAtId(nPre);
                            }
                            if (nAft <= cnt && nAft > 0)
                            {
                                aftEnt = entities.EntityAtId(nAft);
                            }

                            sp = new Point3d(dp.X, dp.Y, dp.Z);
                            tsp = new Point3d(ep.X, ep.Y, ep.Z);

                            // As for tangents, an end that joins an arc or a group is shortened by
                            // the marker radius. The start is shortened when it lies in the
                            // window; the end is shortened when the arc overlaps the window.
                            if (preEnt is not null)
                            {
                                var type1 = preEnt.Type;
                                if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup ||
                                     type1 == AeccAlignmentEntityType.aeccArc)
                                {
                                    if (dCurveStart >= dStart && dCurveStart <= dEnd)
                                    {
                                        sp = new Point3d(sp.X + dscale * 1.5 / 20, sp.Y, sp.Z);
                                    }
                                }
                            }
                            if (aftEnt is not null)
                            {
                                var type1 = aftEnt.Type;
                                if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup ||
                                     type1 == AeccAlignmentEntityType.aeccArc)
                                {
                                    if (dCurveEnd >= dStart && dCurveStart <= dEnd)
                                    {
                                        tsp = new Point3d(tsp.X - dscale * 1.5 / 20, tsp.Y, tsp.Z);
                                    }
                                }
                            }
                            // The middle-line segment is drawn first. sp and tsp are then raised
                            // by the signed offset, keeping the shortened X values, and drawn as
                            // the arc's level curvature line.
                            Line btLine = new Line(sp, tsp);
                            btLine.Layer = layerName;
                            btLine.ColorIndex = iColor;
                            wd.Geometry.Draw(btLine);

                            sp = new Point3d(sp.X, sp.Y + 1000 * maxRadius / R, sp.Z);
                            // tsp takes sp's new Y so that the curvature line stays horizontal.
                            tsp = new Point3d(tsp.X, sp.Y, tsp.Z);

                            Line LineArcCurex = new Line(sp, tsp);
                            LineArcCurex.Layer = layerName;
                            LineArcCurex.ColorIndex = iColor;
                            wd.Geometry.Draw(LineArcCurex);

                            CMText pText = new CMText { LayerName = layerName, Color = (UInt16)iColor, Align = 8 };
                            // R is printed as its absolute value, while the label height uses the
                            // signed offset. For a counterclockwise arc, both labels therefore sit
                            // around the curvature line below the middle line.
                            string RstrForm = string.Format("R={0:F3}", Math.Abs(R));
                            pText.TextString = RstrForm;
                            pText.TextHeight = acrxEntryPoint.bandtxtheight;
                            // The labels are centred on the full span from dp to ep, 0.1 text
                            // height above and below the curvature line.
                            tep = new Point3d((dp.X + ep.X) / 2, dscale / 2 + 1000 * maxRadius / R + acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, tep.Z);
                            pText.Location = tep;
                            pText.Create(wd);

                            CMText pText4 = new CMText { LayerName = layerName, Color = (UInt16)iColor, Align = 2 };
                            double L = 0.0;
                            L = pArcCurve.Length;
                            string LstrForm = string.Format("L={0:F3}", L);
                            pText4.TextString = LstrForm;
                            pText4.TextHeight = acrxEntryPoint.bandtxtheight;
                            tep = new Point3d(tep.X, dscale / 2 + 1000 * maxRadius / R - acrxEntryPoint.bandtxtheight * 0.1 + varOriginBand1.Y, tep.Z);
                            pText4.Location = tep;
                            pText4.Create(wd);
                        }
                    }
                }
                else if (type == AeccAlignmentEntityType.aeccSpiral)
                {
                    IAeccAlignmentSpiral pCurveSpiral = null;

                    pCurveSpiral = (IAeccAlignmentSpiral)entItem;
                    if (pCurveSpiral is not null)
                    {
                        AeccAlignmentSpiralDirectionType SpiralType;

                        double R = 0.0;
                        double LenCurveSpiral = 0.0;
                        double radiusStart = 0.0;
                        double radiusEnd = 0.0;
                        double clothoidParam = 0.0;
                        int nSpiralflag = 0;
                        // The spiral's length and its parameter A feed the L and A labels at the
                        // end of this block.
                        LenCurveSpiral = pCurveSpiral.Length;

                        clothoidParam = pCurveSpiral.A;
                        // RadiusIn is read before the infinity test. When neither end is infinite,
                        // the flag stays 0 and RadiusOut is taken as the curved end.
                        radiusStart = pCurveSpiral.RadiusIn;
                        // An infinite radius is treated as zero, and that end is taken as the
                        // straight end. nSpiralflag 0 means the curved end is the end radius, and
                        // 1 means it is the start radius. If neither radius is infinite, the flag
                        // stays 0.
                        if (double.IsInfinity(radiusStart))
                        {
                            radiusStart = 0.0;
                            nSpiralflag = 0;
                        }

                        radiusEnd = pCurveSpiral.RadiusOut;
                        if (double.IsInfinity(radiusEnd))
                        {
                            radiusEnd = 0.0;
                            nSpiralflag = 1;
                        }

                        // R is the curved-end radius, negated for a spiral that turns left. Left
                        // spirals therefore rise below the middle line, matching counterclockwise
                        // arcs.
                        SpiralType = pCurveSpiral.Direction;

                        dCurveStart = pCurveSpiral.StartingStation;
                        dCurveEnd = pCurveSpiral.EndingStation;
                        if (nSpiralflag == 0)
                        {
                            if (SpiralType == AeccAlignmentSpiralDirectionType.aeccAlignmentSpiralDirectionLeft)
                            {
                                R = -1 * radiusEnd;
                            }
                            else
                            {
                                R = radiusEnd;
                            }
                        }
                        else
                        {
                            if (SpiralType == AeccAlignmentSpiralDirectionType.aeccAlignmentSpiralDirectionLeft)
                            {
                                R = -1 * radiusStart;
                            }
                            else
                            {
                                R = radiusStart;
                            }
                        }
                        bool bSet = false;
                        // Case one: the spiral starts inside the window. Its straight end sits on
                        // the middle line and its curved end at the full offset.
                        if (dCurveStart >= dStart && dCurveStart < dEnd)
                        {
                            dp = new Point3d(dCurveStart - dStart + varOriginBand1.X, dp.Y, dp.Z);
                            if (dCurveEnd >= dStart && dCurveEnd <= dEnd)
                            {
                                ep = new Point3d(dp.X + dCurveEnd - dCurveStart, ep.Y, ep.Z);
                                // With flag 0 the line rises from the middle line at the start to
                                // the offset at the end. With flag 1 it falls from the offset at
                                // the start to the middle line at the end.
                                if (nSpiralflag == 0)
                                {
                                    dp = new Point3d(dp.X, dscale / 2 + varOriginBand1.Y, dp.Z);
                                    ep = new Point3d(ep.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, ep.Z);
                                }
                                else
                                {
                                    ep = new Point3d(ep.X, dscale / 2 + varOriginBand1.Y, ep.Z);
                                    dp = new Point3d(dp.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, dp.Z);
                                }
                            }
                            else
                            {
                                ep = new Point3d(dp.X + dEnd - dCurveStart, ep.Y, ep.Z);
                                if (nSpiralflag == 0)
                                {
                                    dp = new Point3d(dp.X, dscale / 2 + varOriginBand1.Y, dp.Z);
                                    // When the spiral is clipped, the cut end's height is set in
                                    // proportion to how far the window reaches into the spiral.
                                    // For example, a cut at 40% of the spiral's length takes 0.4
                                    // of the curvature offset above the middle line.
                                    ep = new Point3d(ep.X, dscale / 2 + 1000 * maxRadius / R * (dEnd - dCurveStart) / (dCurveEnd - dCurveStart) + varOriginBand1.Y, ep.Z);
                                }
                                else
                                {
                                    // Falling, the curved start keeps the full offset and the cut
                                    // end what is left of it before the tangent end.
                                    ep = new Point3d(ep.X, dscale / 2 + 1000 * maxRadius / R * (dCurveEnd - dEnd) / (dCurveEnd - dCurveStart) + varOriginBand1.Y, ep.Z);
                                    dp = new Point3d(dp.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, dp.Z);
                                }
                            }
                            bSet = true;

                            // Start marker. Hatch type is 0 after a tangent or a spiral and 1
                            // after a group. An arc neighbour leaves the type at 0 but is then
                            // excluded, so no marker is made after an arc or a group.
                            int nStartEntity = 0;
                            nStartEntity = pCurveSpiral.EntityBefore;
                            preEnt = null;
                            if (nStartEntity > 0)
                            {
                                preEnt = entities.EntityAtId(nStartEntity);
                            }
                            if (preEnt is not null)
                            {
                                var type1 = preEnt.Type;

                                int nHatchType = 0;

                                if (type1 == AeccAlignmentEntityType.aeccTangent
                                    || type1 == AeccAlignmentEntityType.aeccSpiral)
                                {
                                    nHatchType = 0;
                                }
                                else if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup)
                                {
                                    nHatchType = 1;
                                }
                                if (nHatchType == 0)
                                {
                                    if (type1 != AeccAlignmentEntityType.aeccArc)
                                    {
                                        HatchedCircleMarker acGPCirLineHM = new HatchedCircleMarker { LayerName = layerName, Color = (UInt16)iColor };
                                        string chainageString = acrxEntryPoint.sokudenview(acrxEntryPoint.getAheadSta(dCurveStart, ref varStationEquation));
                                        acGPCirLineHM.TextString = chainageString;

                                        acGPCirLineHM.Radius = dscale * 1.5 / 20;
                                        acGPCirLineHM.HatchType = nHatchType;
                                        acGPCirLineHM.LineLength = dscale / 2;

                                        acGPCirLineHM.TextHeight = acrxEntryPoint.bandtxtheight;
                                        acGPCirLineHM.Outpos = new Point3d(dCurveStart - dStart + varOriginBand1.X,
                                            dscale / 2 + varOriginBand1.Y, 0.0);

                                        acGPCirLineHM.BlockTableRecord = new BlockTableRecord();
                                        acGPCirLineHM.Create(wd);

                                    }
                                }
                            }
                        }
                        else if (dCurveEnd > dStart && dCurveEnd < dEnd)
                        {
                            // Case two: the spiral starts before the window and ends inside it.
                            // The clipped start takes the share of the offset set by how far the
                            // window start lies into the spiral. Example: spiral 100..200 with
                            // dStart 150 and flag 0 gives half the offset at the origin and the
                            // full offset at the spiral end.
                            bSet = true;
                            dp = new Point3d(varOriginBand1.X, dp.Y, dp.Z);
                            ep = new Point3d(dp.X + dCurveEnd - dStart, ep.Y, ep.Z);
                            if (nSpiralflag == 0)
                            {
                                dp = new Point3d(dp.X, dscale / 2 + 1000 * maxRadius / R * (dStart - dCurveStart) / (dCurveEnd - dCurveStart) + varOriginBand1.Y, dp.Z);
                                ep = new Point3d(ep.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, ep.Z);
                            }
                            else
                            {
                                ep = new Point3d(ep.X, dscale / 2 + varOriginBand1.Y, ep.Z);
                                dp = new Point3d(dp.X, dscale / 2 + 1000 * maxRadius / R * (dCurveEnd - dStart) / (dCurveEnd - dCurveStart) + varOriginBand1.Y, dp.Z);
                            }
                        }
                        else if (dStart > dCurveStart && dStart < dCurveEnd)
                        {
                            // Case three: the window lies wholly inside the spiral, and both ends
                            // take proportional heights. With spiral 100..200, window 120..180 and
                            // flag 0, the ends are at 0.2 and 0.8 of the offset. With flag 1 they
                            // are at 0.8 and 0.2.
                            bSet = true;
                            dp = new Point3d(varOriginBand1.X, dp.Y, dp.Z);
                            ep = new Point3d(dp.X + dEnd - dStart, ep.Y, ep.Z);
                            if (nSpiralflag == 0)
                            {
                                dp = new Point3d(dp.X, dscale / 2 + 1000 * maxRadius / R * (dStart - dCurveStart) / (dCurveEnd - dCurveStart) + varOriginBand1.Y, dp.Z);
                                ep = new Point3d(ep.X, dscale / 2 + 1000 * maxRadius / R * (dEnd - dCurveStart) / (dCurveEnd - dCurveStart) + varOriginBand1.Y, ep.Z);
                            }
                            else
                            {
                                ep = new Point3d(ep.X, dscale / 2 + 1000 * maxRadius / R * (dCurveEnd - dEnd) / (dCurveEnd - dCurveStart) + varOriginBand1.Y, ep.Z);
                                dp = new Point3d(dp.X, dscale / 2 + 1000 * maxRadius / R * (dCurveEnd - dStart) / (dCurveEnd - dCurveStart) + varOriginBand1.Y, dp.Z);
                            }
                        }
                        else
                        {
                            bSet = false;
                        }
                        // End marker, when the spiral end lies within [dStart, dEnd]. Hatch type
                        // is 2 before a tangent or a spiral and 1 before a group. No marker is
                        // made before an arc.
                        if (dCurveEnd >= dStart && dCurveEnd <= dEnd)
                        {
                            int nEnd = 0;
                            nEnd = pCurveSpiral.EntityAfter;
                            aftEnt = null;
                            if (nEnd > 0 && nEnd <= cnt)
                            {
                                aftEnt = entities.EntityAtId(nEnd);
                            }
                            if (aftEnt is not null)
                            {
                                var type1 = aftEnt.Type;

                                int nHatchType = 0;

                                if (type1 == AeccAlignmentEntityType.aeccTangent
                                    || type1 == AeccAlignmentEntityType.aeccSpiral)
                                {
                                    nHatchType = 2;
                                }
                                else if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup)
                                {
                                    nHatchType = 1;
                                }

                                if (type1 != AeccAlignmentEntityType.aeccArc)
                                {
                                    HatchedCircleMarker acGPCirLineHM = new HatchedCircleMarker { LayerName = layerName, Color = (UInt16)iColor };
                                    string chainageString = acrxEntryPoint.sokudenview(acrxEntryPoint.getAheadSta(dCurveEnd, ref varStationEquation));
                                    acGPCirLineHM.TextString = chainageString;

                                    acGPCirLineHM.Radius = dscale * 1.5 / 20;
                                    acGPCirLineHM.HatchType = nHatchType;
                                    acGPCirLineHM.LineLength = dscale / 2;

                                    acGPCirLineHM.TextHeight = acrxEntryPoint.bandtxtheight;
                                    acGPCirLineHM.Outpos = new Point3d(dCurveEnd - dStart + varOriginBand1.X,
                                        dscale / 2 + varOriginBand1.Y, 0);

                                    acGPCirLineHM.BlockTableRecord = new BlockTableRecord();
                                    acGPCirLineHM.Create(wd);

                                }

                            }
                            else
                            {
                                // With no next entity, a type-2 marker is still drawn when the
                                // spiral's straight end is its end station, which is flag 1.
                                if (nSpiralflag != 0)
                                {
                                    HatchedCircleMarker acGPCirLineHM = new HatchedCircleMarker { LayerName = layerName, Color = (UInt16)iColor };
                                    string chainageString = acrxEntryPoint.sokudenview(acrxEntryPoint.getAheadSta(dCurveEnd, ref varStationEquation));
                                    acGPCirLineHM.TextString = chainageString;

                                    acGPCirLineHM.Radius = dscale * 1.5 / 20;
                                    acGPCirLineHM.HatchType = 2L;
                                    acGPCirLineHM.LineLength = dscale / 2;

                                    acGPCirLineHM.TextHeight = acrxEntryPoint.bandtxtheight;
                                    acGPCirLineHM.Outpos = new Point3d(dCurveEnd - dStart + varOriginBand1.X,
                                        dscale / 2 + varOriginBand1.Y, 0);

                                    acGPCirLineHM.BlockTableRecord = new BlockTableRecord();
                                    acGPCirLineHM.Create(wd);
                                }
                            }
                        }
                        if (bSet)
                        {
                            // The base line runs on the middle line under the sloped line. An end
                            // is shortened by the marker radius when it joins a group or another
                            // spiral and that end's window test holds.
                            int nStart = 0;
                            nStart = pCurveSpiral.EntityBefore;
                            int nEnd = 0;
                            nEnd = pCurveSpiral.EntityAfter;
                            preEnt = null;
                            aftEnt = null;
                            if (nStart > 0)
                            {
                                preEnt = entities.EntityAtId(nStart);
                            }
                            if (nEnd <= cnt && nEnd > 0)
                            {
                                aftEnt = entities.EntityAtId(nEnd);
                            }

                            sp = new Point3d(dp.X, dscale / 2 + varOriginBand1.Y, sp.Z);
                            tsp = new Point3d(ep.X, dscale / 2 + varOriginBand1.Y, tsp.Z);
                            if (preEnt is not null)
                            {
                                var type1 = preEnt.Type;
                                if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup ||
                                     type1 == AeccAlignmentEntityType.aeccSpiral)
                                {
                                    if (dCurveStart >= dStart && dCurveStart <= dEnd)
                                    {
                                        sp = new Point3d(sp.X + dscale * 1.5 / 20, sp.Y, sp.Z);
                                    }
                                }
                            }
                            if (aftEnt is not null)
                            {
                                var type1 = aftEnt.Type;
                                if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup ||
                                     type1 == AeccAlignmentEntityType.aeccSpiral)
                                {
                                    if (dCurveEnd >= dStart && dCurveStart <= dEnd)
                                    {
                                        tsp = new Point3d(tsp.X - dscale * 1.5 / 20, tsp.Y, tsp.Z);
                                    }
                                }
                            }

                            Line LineSpiral = new Line(sp, tsp);
                            LineSpiral.Layer = layerName;
                            LineSpiral.ColorIndex = iColor;
                            wd.Geometry.Draw(LineSpiral);

                            sp = new Point3d(sp.X, sp.Y + 1000 * maxRadius / R, sp.Z);
                            tsp = new Point3d(tsp.X, sp.Y, tsp.Z);

                            // The curvature line joins dp and ep directly, so it slopes between
                            // the two heights set in the clipping cases.
                            Line LineSpiralR = new Line(dp, ep);
                            LineSpiralR.Layer = layerName;
                            LineSpiralR.ColorIndex = iColor;
                            wd.Geometry.Draw(LineSpiralR);

                            CMText pText = new CMText { LayerName = layerName, Color = (UInt16)iColor, Align = 8 };
                            // A is printed as the absolute value of the clothoid parameter, with
                            // three decimals.
                            string RstrForm = string.Format("A={0}", Math.Abs(clothoidParam).ToString("F3"));
                            pText.TextString = RstrForm;
                            // Each label is rotated by atan(dY / dX) in degrees, so it lies along
                            // the sloped line.
                            pText.Angle = 180 * Math.Atan((ep.Y - dp.Y) / (ep.X - dp.X)) / Math.PI;
                            pText.TextHeight = acrxEntryPoint.bandtxtheight;
                            tep = new Point3d((dp.X + ep.X) / 2, (ep.Y + dp.Y) / 2, tep.Z);
                            // Each label moves 0.1 text height along the unit normal (-slope, 1) /
                            // sqrt(1 + slope²): the A label toward the upper side and the L label
                            // the opposite way. With slope 0.75 the normal is (-0.6, 0.8), so at
                            // text height 2 the A label moves by (-0.12, 0.16).
                            double slope = (ep.Y - dp.Y) / (ep.X - dp.X);
                            Point3d pnt7 = new Point3d(tep.X - acrxEntryPoint.bandtxtheight * 0.1 * slope / Math.Sqrt(1 + slope * slope),
                                tep.Y + acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + slope * slope), tep.Z);
                            pText.Location = pnt7;
                            pText.Create(wd);

                            CMText pText4 = new CMText { LayerName = layerName, Color = (UInt16)iColor, Angle = 180 * Math.Atan((ep.Y - dp.Y) / (ep.X - dp.X)) / Math.PI, Align = 2 };
                            string LstrForm = string.Format("L={0}", LenCurveSpiral.ToString("F3"));
                            pText4.TextString = LstrForm;
                            pText4.TextHeight = acrxEntryPoint.bandtxtheight;
                            pnt7 = new Point3d(tep.X + acrxEntryPoint.bandtxtheight * 0.1 * slope / Math.Sqrt(1 + slope * slope),
                                tep.Y - acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + slope * slope), pnt7.Z);
                            pText4.Location = pnt7;
                            pText4.Create(wd);
                        }
                    }
                }
                else if (type == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup)
                {
                    var pSCS = (IAeccAlignmentSCSGroup)entItem;
                    if (pSCS is not null)
                    {
                        IAeccAlignmentArc pCurveArc;
                        var pSpiralIn = pSCS.SpiralIn;
                        pCurveArc = pSCS.Arc;
                        var pSpiralOut = pSCS.SpiralOut;
                        // All three parts must exist, or the group draws nothing.
                        if (pSpiralIn is not null && pSpiralOut is not null && pCurveArc is not null)
                        {
                            double R = 0;
                            R = pCurveArc.Radius;

                            // The group is drawn as three parts, each with its own flag: the
                            // spiral in (bSet1), the arc (bSet2) and the spiral out (bSet3). A
                            // flag is cleared only when its part misses the window.
                            bool bSet1 = true;
                            bool bSet2 = true;
                            bool bSet3 = true;
                            double dCurveArcStart1, dCurveArcEnd1;
                            dCurveArcStart1 = 0; dCurveArcEnd1 = 0;
                            // dCurveArcStart1 and dCurveArcEnd1 mark where the group's arc begins
                            // and ends. They start as the group's outer stations and move to the
                            // spiral in's end and the spiral out's start only when that spiral has
                            // positive length.
                            dCurveArcStart1 = pSCS.StartingStation;
                            dCurveArcEnd1 = pSCS.EndingStation;

                            double dlenArcIn, dlenArcOut;
                            dlenArcIn = 0; dlenArcOut = 0;

                            dlenArcIn = pSpiralIn.Length;
                            dlenArcOut = pSpiralOut.Length;
                            if (dlenArcIn > 0)
                            {
                                dCurveArcStart1 = pSpiralIn.EndingStation;
                                // The curvature sign for the whole group comes from the spiral
                                // in's direction. When the spiral in has zero length, the arc's
                                // own turn gives it.
                                if (pSpiralIn.Direction == AeccAlignmentSpiralDirectionType.aeccAlignmentSpiralDirectionLeft)
                                {
                                    R = R * -1;
                                }
                            }
                            else if (!pCurveArc.Clockwise)
                            {
                                R = R * -1;
                            }
                            if (dlenArcOut > 0)
                            {
                                dCurveArcEnd1 = pSpiralOut.StartingStation;
                            }

                            // The spiral in runs from dStartStation to dCurveArcStart1, and the
                            // spiral out runs from dCurveArcEnd1 to dEndStation. Either may have
                            // zero length.
                            double dStartStation = 0;
                            double dEndStation = 0;
                            dStartStation = pSCS.StartingStation;
                            dEndStation = pSCS.EndingStation;

                            // Spiral in, with the group starting inside the window. A start marker
                            // is made only when nHatchType stays 0: after a tangent, or after any
                            // type other than a group or an arc. Unlike the lone arc and spiral
                            // cases, a spiral neighbour is not excluded here.
                            if (dStartStation >= dStart && dStartStation < dEnd)
                            {
                                int nStartSpiralIn = 0;
                                nStartSpiralIn = pSpiralIn.EntityBefore;
                                preEnt = null;
                                if (nStartSpiralIn > 0)
                                {
                                    preEnt = entities.EntityAtId(nStartSpiralIn);
                                }
                                if (preEnt is not null)
                                {
                                    var type1 = preEnt.Type;

                                    int nHatchType = 0;

                                    if (type1 == AeccAlignmentEntityType.aeccTangent)
                                    {
                                        nHatchType = 0;
                                    }
                                    else if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup
                                        || type1 == AeccAlignmentEntityType.aeccArc)
                                    {
                                        nHatchType = 1;
                                    }

                                    if (nHatchType == 0)
                                    {
                                        HatchedCircleMarker acGPCirLineHM = new HatchedCircleMarker { LayerName = layerName, Color = (UInt16)iColor };
                                        string chainageString = acrxEntryPoint.sokudenview(acrxEntryPoint.getAheadSta(dStartStation, ref varStationEquation));
                                        acGPCirLineHM.TextString = chainageString;

                                        acGPCirLineHM.Radius = dscale * 1.5 / 20;
                                        acGPCirLineHM.HatchType = nHatchType;
                                        acGPCirLineHM.LineLength = dscale / 2;

                                        acGPCirLineHM.TextHeight = acrxEntryPoint.bandtxtheight;
                                        acGPCirLineHM.Outpos = new Point3d(dStartStation - dStart + varOriginBand1.X,
                                            dscale / 2 + varOriginBand1.Y, 0);

                                        acGPCirLineHM.BlockTableRecord = new BlockTableRecord();
                                        acGPCirLineHM.Create(wd);
                                    }
                                }

                                // The spiral in rises from the middle line at the group start to
                                // the full offset at the arc start. When the arc start lies past
                                // the window, it stops at the window end at the share (dEnd -
                                // dStartStation) / (dCurveArcStart1 - dStartStation) of the
                                // offset. Example: group start 100, arc start 160 and dEnd 130
                                // give half the offset.
                                dp = new Point3d(dStartStation - dStart + varOriginBand1.X, dscale / 2 + varOriginBand1.Y, 0.0);
                                if (dCurveArcStart1 >= dStart && dCurveArcStart1 < dEnd)
                                {
                                    ep = new Point3d(dCurveArcStart1 - dStart + varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, ep.Z);
                                }
                                else
                                {
                                    ep = new Point3d(dEnd - dStart + varOriginBand1.X, ep.Y, ep.Z);
                                    // A zero-length spiral in would divide by zero in the share,
                                    // so it takes the full offset instead.
                                    if ((dCurveArcStart1 - dStartStation) == 0)
                                    {
                                        ep = new Point3d(ep.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, ep.Z);
                                    }
                                    else
                                    {
                                        ep = new Point3d(ep.X, dscale / 2 + (dEnd - dStartStation) * (1000 * maxRadius / R) / (dCurveArcStart1 - dStartStation) + varOriginBand1.Y, ep.Z);
                                    }
                                }
                            }
                            else
                            {
                                // The group starts before the window. If the arc start is strictly
                                // inside the window, the spiral in is clipped at the origin with
                                // the share (dStart - dStartStation) over the spiral in length,
                                // and ends at the full offset at the arc start.
                                double dCurveArcStation = 0.0;
                                dCurveArcStation = pCurveArc.StartingStation;
                                if (dCurveArcStart1 > dStart && dCurveArcStart1 < dEnd)
                                {
                                    if ((dCurveArcStart1 - dStartStation) == 0)
                                    {
                                        dp = new Point3d(dp.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, dp.Z);
                                    }
                                    else
                                    {
                                        dp = new Point3d(dp.X, dscale / 2 + (dStart - dStartStation) * (1000 * maxRadius / R) / (dCurveArcStart1 - dStartStation) + varOriginBand1.Y, dp.Z);
                                    }
                                    dp = new Point3d(varOriginBand1.X, dp.Y, 0);
                                    ep = new Point3d(dCurveArcStart1 - dStart + varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, 0);
                                }
                                else if (dStart > dStartStation && dStart < dCurveArcStation)
                                {
                                    if ((dCurveArcStart1 - dStartStation) == 0)
                                    {
                                        dp = new Point3d(dp.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, dp.Z);
                                        ep = new Point3d(ep.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, ep.Z);
                                    }
                                    else
                                    {
                                        dp = new Point3d(dp.X, dscale / 2 + (dStart - dStartStation) * (1000 * maxRadius / R) / (dCurveArcStart1 - dStartStation) + varOriginBand1.Y, dp.Z);
                                        ep = new Point3d(ep.X, dscale / 2 + (dEnd - dStartStation) * (1000 * maxRadius / R) / (dCurveArcStart1 - dStartStation) + varOriginBand1.Y, ep.Z);
                                    }
                                    dp = new Point3d(varOriginBand1.X, dp.Y, 0);
                                    ep = new Point3d(dEnd - dStart + varOriginBand1.X, ep.Y, 0);
                                }
                                else
                                {
                                    // Otherwise the spiral in does not reach the window, and bSet1
                                    // is cleared.
                                    bSet1 = false;
                                }
                            }

                            // The spiral in is drawn as its sloped line, then a middle-line
                            // segment beneath it. The segment is shortened at the group start when
                            // that station lies in the window, so it stops at the marker.
                            if (bSet1)
                            {
                                Line curveLine = new Line(dp, ep);
                                curveLine.Layer = layerName;
                                curveLine.ColorIndex = iColor;
                                wd.Geometry.Draw(curveLine);

                                sp = new Point3d(dp.X, dscale / 2 + varOriginBand1.Y, sp.Z);
                                tsp = new Point3d(ep.X, sp.Y, tsp.Z);
                                if (dStartStation >= dStart && dStartStation <= dEnd)
                                {
                                    sp = new Point3d(sp.X + dscale * 1.5 / 20, sp.Y, sp.Z);
                                }
                                Line mLine = new Line(sp, tsp);
                                mLine.Layer = layerName;
                                mLine.ColorIndex = iColor;
                                wd.Geometry.Draw(mLine);

                                double Lin = 0.0;
                                Lin = pSpiralIn.Length;
                                // The A and L labels appear only when the spiral in has length, so
                                // a group without one labels only its arc and spiral out.
                                if (Lin > 0)
                                {
                                    CMText pText = new CMText { LayerName = layerName, Color = (UInt16)iColor, Angle = 180 * Math.Atan((ep.Y - dp.Y) / (ep.X - dp.X)) / Math.PI, Align = 8 };
                                    double A = 0.0;
                                    A = pSpiralIn.A;
                                    // Unlike the lone spiral, A here is printed as read, without
                                    // Math.Abs, with three decimals.
                                    string AstrForm = string.Format("A={0}", A.ToString("F3"));
                                    pText.TextString = AstrForm;

                                    pText.TextHeight = acrxEntryPoint.bandtxtheight;
                                    tep = new Point3d((dp.X + ep.X) / 2, (ep.Y + dp.Y) / 2, tep.Z);
                                    double slope = (ep.Y - dp.Y) / (ep.X - dp.X);
                                    Point3d pnt7 = new Point3d(tep.X - acrxEntryPoint.bandtxtheight * 0.1 * slope / Math.Sqrt(1 + slope * slope),
                                        tep.Y + acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + slope * slope), tep.Z);
                                    pText.Location = pnt7;
                                    pText.Create(wd);

                                    CMText pText4 = new CMText { LayerName = layerName, Color = (UInt16)iColor, Align = 2, Angle = 180 * Math.Atan((ep.Y - dp.Y) / (ep.X - dp.X)) / Math.PI };
                                    string LstrForm = string.Format("L={0}", Lin.ToString("F3"));
                                    pText4.TextString = LstrForm;
                                    pText4.TextHeight = acrxEntryPoint.bandtxtheight;
                                    pnt7 = new Point3d(tep.X + acrxEntryPoint.bandtxtheight * 0.1 * slope / Math.Sqrt(1 + slope * slope),
                                        tep.Y - acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + slope * slope), pnt7.Z);
                                    pText4.Location = pnt7;
                                    pText4.Create(wd);
                                }
                            }

                            // Arc part: a level line at the full offset, clipped to the window by
                            // the same three cases, with clipped ends placed at the origin or the
                            // window end.
                            if (dCurveArcStart1 >= dStart && dCurveArcStart1 < dEnd)
                            {
                                dp = new Point3d(dCurveArcStart1 - dStart + varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, 0.0);
                                if (dCurveArcEnd1 >= dStart && dCurveArcEnd1 < dEnd)
                                {
                                    ep = new Point3d(dCurveArcEnd1 - dStart + varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, ep.Z);
                                }
                                else
                                {
                                    ep = new Point3d(dEnd - dStart + varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, ep.Z);
                                }
                            }
                            else if (dCurveArcEnd1 > dStart && dCurveArcEnd1 < dEnd)
                            {
                                dp = new Point3d(varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, 0.0);
                                ep = new Point3d(dCurveArcEnd1 - dStart + varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, 0.0);
                            }
                            else if (dStart > dCurveArcStart1 && dStart < dCurveArcEnd1)
                            {
                                dp = new Point3d(varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, 0.0);
                                ep = new Point3d(dEnd - dStart + varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, 0.0);
                            }
                            else
                            {
                                bSet2 = false;
                            }

                            if (bSet2)
                            {
                                Line mline1 = new Line(dp, ep);
                                mline1.Layer = layerName;
                                mline1.ColorIndex = iColor;
                                wd.Geometry.Draw(mline1);

                                // The middle segment is shortened at its start when the arc start
                                // is the group start and lies in the window. It is also shortened,
                                // wherever the joint lies, when the spiral in is no longer than
                                // the marker radius. The end is treated the same way with the
                                // spiral out. With dscale 20 the radius is 1.5, so a 1.2-long
                                // spiral in still shortens the segment.
                                sp = new Point3d(dp.X, dscale / 2 + varOriginBand1.Y, sp.Z);
                                tsp = new Point3d(ep.X, sp.Y, tsp.Z);
                                if (dCurveArcStart1 == dStartStation)
                                {
                                    if (dCurveArcStart1 >= dStart && dCurveArcStart1 <= dEnd)
                                    {
                                        sp = new Point3d(sp.X + dscale * 1.5 / 20, sp.Y, sp.Z);
                                    }
                                }
                                else if (dCurveArcStart1 - dStartStation <= dscale * 1.5 / 20)
                                {
                                    sp = new Point3d(sp.X + dscale * 1.5 / 20, sp.Y, sp.Z);
                                }
                                if (dCurveArcEnd1 == dEndStation)
                                {
                                    if (dCurveArcEnd1 >= dStart && dCurveArcEnd1 <= dEnd)
                                    {
                                        tsp = new Point3d(tsp.X - dscale * 1.5 / 20, tsp.Y, tsp.Z);
                                    }
                                }
                                else if (dEndStation - dCurveArcEnd1 <= dscale * 1.5 / 20)
                                {
                                    tsp = new Point3d(tsp.X - dscale * 1.5 / 20, tsp.Y, tsp.Z);
                                }
                                Line mLineTemp2 = new Line(sp, tsp);
                                mLineTemp2.ColorIndex = iColor;
                                mLineTemp2.Layer = layerName;
                                wd.Geometry.Draw(mLineTemp2);

                                CMText pText = new CMText { LayerName = layerName, Color = (UInt16)iColor, Align = 8 };
                                // R is printed as its absolute value. Both labels are centred on
                                // the arc span, 0.1 text height above and below the offset height
                                // held in dp.Y.
                                string RstrForm = string.Format("R={0}", Math.Abs(R).ToString("F3"));
                                pText.TextString = RstrForm;
                                tep = new Point3d((dp.X + ep.X) / 2, dp.Y + acrxEntryPoint.bandtxtheight * 0.1, tep.Z);
                                pText.Location = tep;
                                pText.TextHeight = acrxEntryPoint.bandtxtheight;
                                pText.Create(wd);

                                CMText pText4 = new CMText { LayerName = layerName, Color = (UInt16)iColor, Align = 2 };
                                double Larc = 0.0;
                                Larc = pCurveArc.Length;
                                string LstrForm = string.Format("L={0}", Larc.ToString("F3"));
                                pText4.TextString = LstrForm;
                                tep = new Point3d(tep.X, dp.Y - acrxEntryPoint.bandtxtheight * 0.1, tep.Z);
                                pText4.Location = tep;
                                pText4.TextHeight = acrxEntryPoint.bandtxtheight;
                                pText4.Create(wd);
                            }

                            // Spiral out: it falls from the full offset at the arc end to the
                            // middle line at the group end. A clipped end takes the share
                            // (dEndStation - station) / (dEndStation - dCurveArcEnd1) of the
                            // offset. Example: arc end 300, group end 360 and dEnd 330 give half
                            // the offset at the window end.
                            if (dCurveArcEnd1 >= dStart && dCurveArcEnd1 < dEnd)
                            {
                                dp = new Point3d(dCurveArcEnd1 - dStart + varOriginBand1.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, 0.0);
                                if (dEndStation >= dStart && dEndStation < dEnd)
                                {
                                    ep = new Point3d(dEndStation - dStart + varOriginBand1.X, dscale / 2 + varOriginBand1.Y, ep.Z);
                                }
                                else
                                {
                                    ep = new Point3d(dEnd - dStart + varOriginBand1.X, ep.Y, ep.Z);
                                    // A zero-length spiral out ends on the middle line rather than
                                    // dividing by zero.
                                    if ((dEndStation - dCurveArcEnd1) == 0)
                                    {
                                        ep = new Point3d(ep.X, dscale / 2 + varOriginBand1.Y, ep.Z);
                                    }
                                    else
                                    {
                                        ep = new Point3d(ep.X, dscale / 2 + (dEndStation - dEnd) * (1000 * maxRadius / R) / (dEndStation - dCurveArcEnd1) + varOriginBand1.Y, ep.Z);
                                    }
                                }
                            }
                            else if (dEndStation > dStart && dEndStation < dEnd)
                            {
                                if ((dEndStation - dCurveArcEnd1) == 0)
                                {
                                    dp = new Point3d(dp.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, dp.Z);
                                }
                                else
                                {
                                    dp = new Point3d(dp.X, dscale / 2 + (dEndStation - dStart) * (1000 * maxRadius / R) / (dEndStation - dCurveArcEnd1) + varOriginBand1.Y, dp.Z);
                                }
                                dp = new Point3d(varOriginBand1.X, dp.Y, 0.0);
                                ep = new Point3d(dEndStation - dStart + varOriginBand1.X, dscale / 2 + varOriginBand1.Y, 0.0);
                            }
                            else if (dStart > dCurveArcEnd1 && dEnd < dEndStation)
                            {
                                if ((dEndStation - dCurveArcEnd1) == 0)
                                {
                                    dp = new Point3d(dp.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, dp.Z);
                                    ep = new Point3d(ep.X, dscale / 2 + 1000 * maxRadius / R + varOriginBand1.Y, ep.Z);
                                }
                                else
                                {
                                    dp = new Point3d(dp.X, dscale / 2 + (dEndStation - dStart) * (1000 * maxRadius / R) / (dEndStation - dCurveArcEnd1) + varOriginBand1.Y, dp.Z);
                                    ep = new Point3d(ep.X, dscale / 2 + (dEndStation - dEnd) * (1000 * maxRadius / R) / (dEndStation - dCurveArcEnd1) + varOriginBand1.Y, ep.Z);
                                }
                                dp = new Point3d(varOriginBand1.X, dp.Y, 0.0);
                                ep = new Point3d(dEnd - dStart + varOriginBand1.X, ep.Y, ep.Z);
                            }
                            else
                            {
                                bSet3 = false;
                            }

                            // The group end marker uses the entity after the spiral out as its
                            // neighbor. It is drawn only when the group end is strictly inside the
                            // window.
                            if (dEndStation > dStart && dEndStation < dEnd)
                            {
                                int nStart = 0;
                                nStart = pSpiralOut.EntityAfter;
                                preEnt = null;
                                if (nStart <= cnt && nStart > 0)
                                {
                                    preEnt = entities.EntityAtId(nStart);
                                }

                                if (preEnt is not null)
                                {
                                    var type1 = preEnt.Type;

                                    int nHatchType = 0;

                                    // Here no type is excluded: any next entity that exists gets a
                                    // marker, with hatch type 2 before a tangent, 1 before a group
                                    // or an arc, and 0 otherwise.
                                    if (type1 == AeccAlignmentEntityType.aeccTangent)
                                    {
                                        nHatchType = 2;
                                    }
                                    else if (type1 == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup ||
                                        type1 == AeccAlignmentEntityType.aeccArc)
                                    {
                                        nHatchType = 1;
                                    }

                                    HatchedCircleMarker acGPCirLineHM = new HatchedCircleMarker { LayerName = layerName, Color = (UInt16)iColor };
                                    string chainageString = acrxEntryPoint.sokudenview(acrxEntryPoint.getAheadSta(dEndStation, ref varStationEquation));
                                    acGPCirLineHM.TextString = chainageString;

                                    acGPCirLineHM.Radius = dscale * 1.5 / 20;
                                    acGPCirLineHM.HatchType = nHatchType;
                                    acGPCirLineHM.LineLength = dscale / 2;

                                    acGPCirLineHM.TextHeight = acrxEntryPoint.bandtxtheight;
                                    acGPCirLineHM.Outpos = new Point3d(dEndStation - dStart + varOriginBand1.X,
                                        dscale / 2 + varOriginBand1.Y, 0);

                                    acGPCirLineHM.BlockTableRecord = new BlockTableRecord();
                                    acGPCirLineHM.Create(wd);
                                }
                            }

                            // The spiral out is drawn as its sloped line, then a middle-line
                            // segment shortened at the group end when that end lies in [dStart,
                            // dEnd].
                            if (bSet3)
                            {
                                Line mLine = new Line(dp, ep);
                                mLine.Layer = layerName;
                                mLine.ColorIndex = iColor;
                                wd.Geometry.Draw(mLine);

                                sp = new Point3d(dp.X, dscale / 2 + varOriginBand1.Y, sp.Z);
                                tsp = new Point3d(ep.X, sp.Y, tsp.Z);

                                if (dEndStation >= dStart && dEndStation <= dEnd)
                                {
                                    tsp = new Point3d(tsp.X - dscale * 1.5 / 20, tsp.Y, tsp.Z);
                                }
                                Line mLine1 = new Line(sp, tsp);
                                mLine1.Layer = layerName;
                                mLine1.ColorIndex = iColor;
                                wd.Geometry.Draw(mLine1);

                                double Lentmp = 0.0;
                                Lentmp = pSpiralOut.Length;
                                // The A and L labels appear only for a spiral out with positive
                                // length. They are rotated and offset along the line's normal in
                                // the same way as the lone spiral's labels.
                                if (Lentmp > 0)
                                {
                                    CMText pText = new CMText { LayerName = layerName, Color = (UInt16)iColor, Angle = 180 * Math.Atan((ep.Y - dp.Y) / (ep.X - dp.X)) / Math.PI, Align = 8 };
                                    double alen = 0.0;
                                    alen = pSpiralOut.A;
                                    // As with the spiral in, A is printed as read, without
                                    // Math.Abs.
                                    string AstrForm = string.Format("A={0}", alen.ToString("F3"));
                                    pText.TextString = AstrForm;
                                    pText.TextHeight = acrxEntryPoint.bandtxtheight;
                                    tep = new Point3d((dp.X + ep.X) / 2, (ep.Y + dp.Y) / 2, tep.Z);
                                    double slope = (ep.Y - dp.Y) / (ep.X - dp.X);
                                    Point3d pnt4 = new Point3d(tep.X - acrxEntryPoint.bandtxtheight * 0.1 * slope / Math.Sqrt(1 + slope * slope),
                                        tep.Y + acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + slope * slope), tep.Z);
                                    pText.Location = pnt4;
                                    pText.Create(wd);

                                    CMText pText4 = new CMText { Color = (UInt16)iColor, LayerName = layerName, Align = 2, Angle = 180 * Math.Atan((ep.Y - dp.Y) / (ep.X - dp.X)) / Math.PI };
                                    string LstrForm = string.Format("L={0}", Lentmp.ToString("F3"));
                                    pText4.TextString = LstrForm;
                                    pText4.TextHeight = acrxEntryPoint.bandtxtheight;
                                    pnt4 = new Point3d(tep.X + acrxEntryPoint.bandtxtheight * 0.1 * slope / Math.Sqrt(1 + slope * slope),
                                        tep.Y - acrxEntryPoint.bandtxtheight * 0.1 / Math.Sqrt(1 + slope * slope), pnt4.Z);
                                    pText4.Location = pnt4;
                                    pText4.Create(wd);
                                }
                            }
                        }
                    }
                }
            }
        }

        #endregion
    }
}
