/*
 * Draws a horizontal-curvature band beneath a profile view as transient graphics during a world
 * draw, turning each alignment element into band linework plus text labels. The visible station
 * range comes from the view and is converted through the alignment's station equations. Band
 * height, layer, colour, text height and text format come from the band and band-style lookups,
 * and the text height and format are stored back on the shared AcrxEntryPoint instance. After a
 * full-width baseline is drawn, the alignment entities are read twice: the first pass only fixes
 * the vertical scale iratio from arc radii, and the second draws tangents, arcs, standalone
 * spirals and spiral-curve-spiral groups clipped to the view. The common style lookup must succeed
 * before anything is drawn, and the point variables shared across the second loop make the result
 * depend on entity order.
 */
namespace AeccCustomDraw
{
    /// <summary>  
    /// 针对道路横曲线绘制特征线方法的示例，其实它是一个重载类  
    /// </summary>
    public partial class AcrxEntryPoint : Autodesk.AutoCAD.GraphicsInterface.DrawableOverrule
    {
        /// <summary>
        /// Draws the curvature band for one profile view: tangents on a mid-height baseline, arcs
        /// as horizontal lines offset by 1000 * iratio / R, spirals as sloped lines between the
        /// baseline and the arc offset. Each element gets a radius or spiral-parameter label above
        /// and a length label below. Only the part of each element inside [dStaMin, dStaMax] is
        /// drawn, with X measured as station minus dStaMin from the band origin.
        /// </summary>
        private static void DrawHeimen1(Autodesk.AECC.Interop.Land.AeccDisplayOrientation viewMode, Autodesk.AECC.Interop.Land.IAeccProfileView profileView,
            int nBandIndex, Autodesk.AutoCAD.Geometry.Point3d varOriginBand, string titletxt, bool Is2009,
            Autodesk.AutoCAD.GraphicsInterface.WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            #region 获取视图数据
            // The alignment returned as the view's Parent supplies both the station equations used
            // to convert the view range and the entity collection read by both passes below, so
            // the band always describes the alignment this view belongs to.
            Autodesk.AECC.Interop.Land.IAeccProfileView pView = profileView;
            Autodesk.AECC.Interop.Land.IAeccAlignment pAlign = pView.Parent;
            Autodesk.AECC.Interop.Land.IAeccStationEquations stationEquations = pAlign.StationEquations;
            double dStaMin = pView.StationStart;
            double dStaMax = pView.StationEnd;
            // These two calls discard their results; only the assignments below change dStaMin and
            // dStaMax. Any side effect they have on stationEquations happens before the real
            // conversion.
            acrxEntryPoint.getBackSta(dStaMax, ref stationEquations, false);
            acrxEntryPoint.getBackSta1(dStaMin, ref stationEquations, false);
            // The view's start and end stations are converted through the station equations, so
            // every later comparison with entity StartingStation and EndingStation uses the same
            // station basis.
            dStaMin = acrxEntryPoint.getBackSta1(dStaMin, ref stationEquations);
            dStaMax = acrxEntryPoint.getBackSta(dStaMax, ref stationEquations);
            #endregion
            #region 声明变量
            // origin begins at the supplied band origin but can be replaced before any drawing:
            // the Is2009 branch rebuilds its X, and the other branch passes it by ref to
            // DrawObiFrame. Every point drawn later is offset from its final value.
            Autodesk.AutoCAD.Geometry.Point3d origin = varOriginBand; //视图左下角点
            // The explicit interface cast throws InvalidCastException if the item does not support
            // the interface; this sits outside the try block below, so such a failure leaves the
            // method before anything is drawn.
            Autodesk.AECC.Interop.Land.IAeccProfileViewBandSetItem band =
                (Autodesk.AECC.Interop.Land.IAeccProfileViewBandSetItem)pView.BandSet.Item(nBandIndex);
            double dHeight = 0;
            dHeight = band.BandStyle.Height;
            // The band style height is passed through processunits, and every vertical position
            // below is a fraction of this value. The baseline sits at bandheight / 2.
            double bandheight = acrxEntryPoint.processunits(dHeight);
            // All six are filled by reference inside getBandCommonStyle, which also receives
            // titletxt by reference; changes to titletxt stay inside this method because the
            // parameter itself was passed by value.
            Autodesk.AECC.Interop.Land.IAeccDisplayStyle pDispProp = null;
            Autodesk.AECC.Interop.Land.IAeccDisplayStyle pDispLabel = null;
            Autodesk.AECC.Interop.Land.IAeccDisplayStyle pDispLabel3 = null;
            Autodesk.AECC.Interop.Land.IAeccBandTitleStyle pTitle = null;
            Autodesk.AECC.Interop.Land.IAeccProfile prof1 = null;
            Autodesk.AECC.Interop.Land.IAeccProfile prof2 = null;
            #endregion
            // If the common style lookup fails, nothing is drawn for this band. pDispLabel3 is
            // dereferenced right after, so a lookup that succeeds must leave it set.
            try
            {
                acrxEntryPoint.getBandCommonStyle(profileView, nBandIndex, ref pDispProp, ref pDispLabel, ref pDispLabel3, ref pTitle,
                    ref titletxt, ref prof1, ref prof2);
            }
            catch (System.Exception e)
            {
                return;
            }
            // Every baseline, vertical, curvature line and label below takes this layer name, so
            // the whole band lands on the layer of the third label style returned by
            // getBandCommonStyle.
            string strLayer = pDispLabel3.Layer;
            // These three are declared here but only receive values just before getBandStyle,
            // which takes them by reference as defaults it may overwrite.
            int titlecolor;
            double titletextheight;
            string titletextform;
            // In the Is2009 branch, X comes from the view's position at dStaMin; Y and Z stay.
            if (Is2009)
            {
                object GP = null;
                // The call returns an X and a Y for dStaMin at elevation 0; only sx is used, while
                // bhhb and GP receive the other outputs.
                profileView.FindXYAtStationAndElevation(dStaMin, 0, out double sx, out double bhhb, out GP);
                origin = new Autodesk.AutoCAD.Geometry.Point3d(sx, origin.Y, origin.Z);
            }
            else
                acrxEntryPoint.DrawObiFrame(profileView, nBandIndex, ref origin, wd, (int)ObiItem.obiAll);
            // 256 is the ByLayer color index. It stays the title color unless getBandStyle
            // overrides it.
            titlecolor = 256;
            // The current instance values act as the defaults handed to getBandStyle together with
            // the text "horizontalgeometry" and the instance's bandName; if that call leaves them
            // untouched, the write-back below stores the same values again.
            titletextheight = acrxEntryPoint.bandtxtheight;
            titletextform = acrxEntryPoint.dbstrForm;
            acrxEntryPoint.getBandStyle(profileView, "horizontalgeometry", acrxEntryPoint.bandName, ref titlecolor,
                ref titletextheight, ref titletextform);

            // The text height and format from the band style are written back to the shared
            // instance, so later bands and calls see these values.
            acrxEntryPoint.bandtxtheight = titletextheight;
            acrxEntryPoint.dbstrForm = titletextform;

            // This is the baseline across the whole visible station range, at half the band
            // height. Its length equals dStaMax - dStaMin, so one station unit maps to one drawing
            // unit in X.
            Autodesk.AutoCAD.Geometry.Point3d linestart = new Autodesk.AutoCAD.Geometry.Point3d(0.0 + origin.X, bandheight / 2 + origin.Y, 0);
            Autodesk.AutoCAD.Geometry.Point3d lineend = new Autodesk.AutoCAD.Geometry.Point3d(dStaMax - dStaMin + origin.X, bandheight / 2 + origin.Y, 0);
            // The Line object exists only to be passed to wd.Geometry.Draw; it is not added to a
            // database in this method, so it is part of the current draw only.
            Autodesk.AutoCAD.DatabaseServices.Line line = new Autodesk.AutoCAD.DatabaseServices.Line(linestart, lineend);
            line.Layer = strLayer;
            line.ColorIndex = titlecolor;
            wd.Geometry.Draw(line);
            // pEntities serves both passes and the EntityAtId neighbour lookups in the arc branch;
            // icount also bounds which EntityAfter ids are looked up there.
            Autodesk.AECC.Interop.Land.IAeccAlignmentEntities pEntities = pAlign.Entities;
            // These neighbour ids and types are shared by every arc branch and are reset to 0 and
            // aeccArc before each lookup, so a value from one entity is never read for the next.
            int entid_1 = 0, entid_2 = 0;
            Autodesk.AECC.Interop.Land.AeccAlignmentEntityType earc1type = Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccArc;
            Autodesk.AECC.Interop.Land.AeccAlignmentEntityType earc2type = Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccArc;
            int icount = 0, ix = 0;
            icount = pEntities.Count;
            ix = 0;
            // First pass, which only sets the curvature scale. The offset of an arc of radius R is
            // 1000 * iratio / R. iratio starts at 10 and is halved until the tightest arc's offset
            // fits within 90% of the band height, with a factor of 2 margin.
            double iratio = 10.0;
            // Only arcs and the arc inside a spiral-curve-spiral group take part here; tangents
            // and standalone spirals leave iratio unchanged, although the spiral branch later
            // draws with the resulting scale.
            for (ix = 0; ix < icount; ix++)
            {
                Autodesk.AECC.Interop.Land.IAeccAlignmentEntity pEntity = null;
                // Item is indexed from 0 to icount - 1 in both passes, while the neighbour lookups
                // in the arc branch go through EntityAtId with entity ids instead.
                pEntity = pEntities.Item(ix);
                Autodesk.AECC.Interop.Land.AeccAlignmentEntityType etype = pEntity.Type;
                if (etype == Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccArc)
                {
                    Autodesk.AECC.Interop.Land.IAeccAlignmentArc pValidArc = (Autodesk.AECC.Interop.Land.IAeccAlignmentArc)pEntity;
                    if (pValidArc != null)
                    {
                        double radius = 0;
                        radius = pValidArc.Radius;
                        // Worked example: bandheight 20 gives a limit of (1000 * 10 * 2) / 18,
                        // about 1111. A radius of 300 halves iratio to 5 (limit about 556), then
                        // to 2.5 (limit about 278), and the loop stops. The offset is then 1000 *
                        // 2.5 / 300, about 8.3, under half of 20. A zero radius would keep halving
                        // without end, so every arc radius must be nonzero.
                        while (System.Math.Abs(radius) < (1000 * iratio * 2) / (bandheight * 9 / 10))
                        {
                            // iratio only shrinks, so after the pass it is fixed by the arc with
                            // the smallest absolute radius; a larger radius seen later never
                            // undoes an earlier halving. A band with no arcs keeps iratio at 10.
                            iratio = iratio / 2;
                        }
                    }
                }
                else if (etype == Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup)
                {
                    Autodesk.AECC.Interop.Land.IAeccAlignmentSCSGroup pSCS = (Autodesk.AECC.Interop.Land.IAeccAlignmentSCSGroup)pEntity;
                    Autodesk.AECC.Interop.Land.IAeccAlignmentArc parc = pSCS.Arc;
                    // A group whose Arc is null contributes nothing to the scale; its entry and
                    // exit spirals are not examined in this pass.
                    if (parc != null)
                    {
                        double radius = 0;
                        radius = parc.Radius;
                        while (System.Math.Abs(radius) < (1000 * iratio * 2) / (bandheight * 9 / 10))
                        {
                            iratio = iratio / 2;
                        }
                    }
                }
            }
            // Second pass, which draws. linestart and lineend carry over between entities, and
            // some branches reuse their previous Y or Z, so the order of entities affects the
            // result.
            double dCurStaStart = 0, dCurStaEnd = 0;
            linestart = new Autodesk.AutoCAD.Geometry.Point3d(0, 0, 0);
            lineend = new Autodesk.AutoCAD.Geometry.Point3d(0, 0, 0);
            Autodesk.AutoCAD.Geometry.Point3d txtPoint = new Autodesk.AutoCAD.Geometry.Point3d(0, 0, 0);
            Autodesk.AutoCAD.Geometry.Point3d vlinestart = new Autodesk.AutoCAD.Geometry.Point3d(0, 0, 0);
            Autodesk.AutoCAD.Geometry.Point3d vlineend = new Autodesk.AutoCAD.Geometry.Point3d(0, 0, 0);
            // Both points are reset to the baseline at the band origin, so the first entity
            // visited reads these values wherever a branch keeps a previous coordinate.
            linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, bandheight / 2 + origin.Y, origin.Z);
            lineend = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, bandheight / 2 + origin.Y, origin.Z);

            // Entities are drawn in index order; an entity whose type matches none of the four
            // branches below draws nothing and leaves linestart and lineend unchanged.
            for (ix = 0; ix < icount; ix++)
            {
                Autodesk.AECC.Interop.Land.IAeccAlignmentEntity pEntity = null;
                pEntity = pEntities.Item(ix);
                Autodesk.AECC.Interop.Land.AeccAlignmentEntityType etype = pEntity.Type;
                // Each entity type uses the same four-way clipping. (1) It starts inside the view
                // and is cut at dStaMax if needed. (2) Only its end is inside, so it starts at the
                // origin. (3) It spans the whole view. (4) It lies fully outside and is skipped.
                if (etype == Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccTangent)
                {
                    Autodesk.AECC.Interop.Land.IAeccAlignmentTangent ptangent = (Autodesk.AECC.Interop.Land.IAeccAlignmentTangent)pEntity;
                    if (ptangent != null)
                    {
                        dCurStaStart = ptangent.StartingStation;
                        dCurStaEnd = ptangent.EndingStation;
                        bool bdraw = false;
                        // The start test uses < dStaMax, so an element that begins exactly at the
                        // view end is not drawn by this branch.
                        if (dCurStaStart >= dStaMin && dCurStaStart < dStaMax)
                        {
                            // Example with dStaMin 1000 and dStaMax 1500: a tangent from 1200 to
                            // 1400 starts at X 200 and ends at 400 past origin.X; one from 1200 to
                            // 1700 also starts at 200 but its end is cut to 200 + 1500 - 1200 =
                            // 500, the band's right edge.
                            linestart = new Autodesk.AutoCAD.Geometry.Point3d(dCurStaStart - dStaMin + origin.X, linestart.Y, linestart.Z);
                            if (dCurStaEnd >= dStaMin && dCurStaEnd <= dStaMax)
                            {
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X + dCurStaEnd - dCurStaStart, lineend.Y, lineend.Z);
                            }
                            else
                            {
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X + dStaMax - dCurStaStart, lineend.Y, lineend.Z);
                            }
                            bdraw = true;
                        }
                        else if (dCurStaEnd > dStaMin && dCurStaEnd < dStaMax)
                        {
                            bdraw = true;
                            // Example: with the view from 1000 to 1500, a tangent from 800 to 1200
                            // fails the start test, ends inside, and runs from origin.X to X 200.
                            // An element ending exactly at dStaMax fails this strict test and is
                            // handled by the next case instead.
                            linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, linestart.Y, linestart.Z);
                            lineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X + dCurStaEnd - dStaMin, lineend.Y, lineend.Z);
                        }
                        else if (dStaMin > dCurStaStart && dStaMin < dCurStaEnd)
                        {
                            bdraw = true;
                            // Reaching this case means the element starts before dStaMin and,
                            // because the previous test failed, ends at or after dStaMax, so it
                            // covers the full width from origin.X to dStaMax - dStaMin.
                            linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, linestart.Y, linestart.Z);
                            lineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X + dStaMax - dStaMin, lineend.Y, lineend.Z);
                        }
                        else
                        {
                            // Skipped elements are those ending at or before dStaMin or starting
                            // at or after dStaMax; an element ending exactly at dStaMin is among
                            // them.
                            bdraw = false;
                        }
                        if (bdraw == true)
                        {
                            // A tangent is always drawn on the baseline, whichever clipping case
                            // applied.
                            lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + origin.Y, lineend.Z);
                            linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + origin.Y, linestart.Z);
                            //绘制电子标签R
                            AeccCustomDraw.Logic.CMText vMTex1 = new AeccCustomDraw.Logic.CMText
                            {
                                Color = (ushort)titlecolor,
                                LayerName = strLayer,
                                Align = 8,
                                TextString = "R=∞",
                                TextHeight = acrxEntryPoint.bandtxtheight
                            };
                            // The infinite-radius label sits just above the baseline at the middle
                            // of the clipped segment, 10% of the text height up. The length label
                            // below mirrors it.
                            txtPoint = new Autodesk.AutoCAD.Geometry.Point3d((linestart.X + lineend.X) / 2, linestart.Y + acrxEntryPoint.bandtxtheight * 0.1, txtPoint.Z);
                            vMTex1.Location = txtPoint;
                            vMTex1.Create(wd);
                            //绘制切线长度
                            AeccCustomDraw.Logic.CMText vMTex2 = new AeccCustomDraw.Logic.CMText
                            {
                                LayerName = strLayer,
                                Color = (ushort)titlecolor,
                                Align = 2
                            };
                            double dLength = 0;
                            dLength = ptangent.Length;
                            // The label shows the full tangent length, not the clipped visible
                            // length.
                            string LinearLength = string.Format("L={0}", dLength.ToString("F3"));
                            vMTex2.TextString = LinearLength;
                            vMTex2.TextHeight = acrxEntryPoint.bandtxtheight;
                            txtPoint = new Autodesk.AutoCAD.Geometry.Point3d(txtPoint.X, linestart.Y - acrxEntryPoint.bandtxtheight * 0.1, txtPoint.Z);
                            vMTex2.Location = txtPoint;
                            vMTex2.Create(wd);
                        }
                    }
                }
                else if (etype == Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccArc)
                {
                    Autodesk.AECC.Interop.Land.IAeccAlignmentArc pValidArc = (Autodesk.AECC.Interop.Land.IAeccAlignmentArc)pEntity;
                    if (pValidArc != null)
                    {
                        double dRadus = 0;
                        dRadus = pValidArc.Radius;
                        dCurStaStart = pValidArc.StartingStation;
                        dCurStaEnd = pValidArc.EndingStation;
                        // Counter-clockwise arcs get a negative radius, so they plot below the
                        // baseline and right-hand and left-hand curves appear on opposite sides.
                        if (!pValidArc.Clockwise)
                        {
                            dRadus = -1.0 * dRadus;
                        }
                        // Example: with iratio 2.5, a clockwise arc of radius 300 sits 1000 * 2.5
                        // / 300, about 8.33, above the baseline, and a counter-clockwise one of
                        // the same radius sits 8.33 below, since its dRadus is -300.
                        bool bdraw = false;
                        if (dCurStaStart >= dStaMin && dCurStaStart < dStaMax)
                        {
                            linestart = new Autodesk.AutoCAD.Geometry.Point3d(dCurStaStart - dStaMin + origin.X, linestart.Y, linestart.Z);
                            if (dCurStaEnd >= dStaMin && dCurStaEnd <= dStaMax)
                            {
                                // The neighbours are found by entity id. EntityAfter is only
                                // looked up when it is no greater than the entity count, so ids
                                // above the count are treated as having no neighbour (default type
                                // aeccArc).
                                entid_1 = 0; entid_2 = 0;
                                entid_1 = pValidArc.EntityBefore;
                                entid_2 = pValidArc.EntityAfter;
                                Autodesk.AECC.Interop.Land.IAeccAlignmentEntity prearc = null;
                                Autodesk.AECC.Interop.Land.IAeccAlignmentEntity lastarc = null;
                                // EntityBefore only has to be positive before EntityAtId is
                                // called; unlike EntityAfter it has no upper bound against icount.
                                if (entid_1 > 0) prearc = pEntities.EntityAtId(entid_1);
                                if ((entid_2 <= icount) && (entid_2 > 0)) lastarc = pEntities.EntityAtId(entid_2);
                                earc1type = Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccArc;
                                earc2type = Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccArc;
                                if (prearc != null) earc1type = prearc.Type;
                                if (lastarc != null) earc2type = lastarc.Type;
                                // In the fully contained case the X span is the arc's station
                                // length: an arc from 1100 to 1250 in a view starting at 1000 runs
                                // from X 100 to 250 past origin.X.
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X + dCurStaEnd - dCurStaStart, lineend.Y, lineend.Z);
                                // This vertical line sits at the arc's end station and joins the
                                // arc offset back to the baseline.
                                vlinestart = new Autodesk.AutoCAD.Geometry.Point3d(dCurStaEnd - dStaMin + origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, vlinestart.Z);
                                vlineend = new Autodesk.AutoCAD.Geometry.Point3d(vlinestart.X, bandheight / 2 + origin.Y, vlineend.Z);
                                //绘制竖直线
                                if ((earc1type != Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccSpiral) &&
                                (earc2type != Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccSpiral))
                                {
                                    // The vertical is suppressed when either neighbour is a
                                    // standalone spiral, on whichever side it is; the spiral
                                    // branch instead draws a sloped line that reaches the arc
                                    // offset at its finite-radius end. Spiral-curve-spiral groups
                                    // do not count as spirals in this test.
                                    Autodesk.AutoCAD.DatabaseServices.Line vLine2 = new Autodesk.AutoCAD.DatabaseServices.Line(vlinestart, vlineend);
                                    vLine2.Layer = strLayer;
                                    vLine2.ColorIndex = titlecolor;
                                    wd.Geometry.Draw(vLine2);
                                }
                            }
                            else
                            {
                                // The arc runs past dStaMax, so its end is cut to the band's right
                                // edge and no end-side vertical is drawn there.
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X + dStaMax - dCurStaStart, lineend.Y, lineend.Z);
                            }
                            bdraw = true;
                            // The start-side vertical at linestart.X is drawn for any arc whose
                            // start lies in view, including the fully contained case, which
                            // already drew the end-side vertical above.
                            vlinestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, vlinestart.Z);
                            vlineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + origin.Y, vlineend.Z);

                            // The neighbour lookup is repeated for the start-side vertical; it
                            // reads the same two ids from the same arc, so in the fully contained
                            // case both verticals are drawn or suppressed together.
                            entid_1 = 0; entid_2 = 0;
                            entid_1 = pValidArc.EntityBefore;
                            entid_2 = pValidArc.EntityAfter;
                            Autodesk.AECC.Interop.Land.IAeccAlignmentEntity prearc1 = null;
                            Autodesk.AECC.Interop.Land.IAeccAlignmentEntity lastarc1 = null;
                            if (entid_1 > 0) prearc1 = pEntities.EntityAtId(entid_1);
                            if ((entid_2 <= icount) && (entid_2 > 0)) lastarc1 = pEntities.EntityAtId(entid_2);
                            earc1type = Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccArc;
                            earc2type = Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccArc;
                            if (prearc1 != null) earc1type = prearc1.Type;
                            if (lastarc1 != null) earc2type = lastarc1.Type;
                            //绘制竖直线
                            if ((earc1type != Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccSpiral) &&
                                (earc2type != Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccSpiral))
                            {
                                Autodesk.AutoCAD.DatabaseServices.Line vLine3 = new Autodesk.AutoCAD.DatabaseServices.Line(vlinestart, vlineend);
                                vLine3.Layer = strLayer;
                                vLine3.ColorIndex = titlecolor;
                                wd.Geometry.Draw(vLine3);
                            }
                        }
                        else if (dCurStaEnd > dStaMin && dCurStaEnd < dStaMax)
                        {
                            bdraw = true;
                            linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, linestart.Y, linestart.Z);
                            lineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X + dCurStaEnd - dStaMin, lineend.Y, lineend.Z);
                            // Only the arc's end is visible, so only the end-side vertical is
                            // drawn.
                            vlinestart = new Autodesk.AutoCAD.Geometry.Point3d(dCurStaEnd - dStaMin + origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, vlinestart.Z);
                            vlineend = new Autodesk.AutoCAD.Geometry.Point3d(vlinestart.X, bandheight / 2 + origin.Y, vlineend.Z);
                            // The same neighbour rule applies: the single visible vertical at the
                            // arc's end is dropped if either neighbour is a standalone spiral.
                            entid_1 = 0; entid_2 = 0;
                            entid_1 = pValidArc.EntityBefore;
                            entid_2 = pValidArc.EntityAfter;
                            Autodesk.AECC.Interop.Land.IAeccAlignmentEntity prearc2 = null;
                            Autodesk.AECC.Interop.Land.IAeccAlignmentEntity lastarc2 = null;
                            if (entid_1 > 0) prearc2 = pEntities.EntityAtId(entid_1);
                            if ((entid_2 <= icount) && (entid_2 > 0)) lastarc2 = pEntities.EntityAtId(entid_2);
                            earc1type = Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccArc;
                            earc2type = Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccArc;
                            if (prearc2 != null) earc1type = prearc2.Type;
                            if (lastarc2 != null) earc2type = lastarc2.Type;
                            if ((earc1type != Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccSpiral) &&
                                (earc2type != Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccSpiral))
                            {
                                Autodesk.AutoCAD.DatabaseServices.Line vLine4 = new Autodesk.AutoCAD.DatabaseServices.Line(vlinestart, vlineend);
                                vLine4.Layer = strLayer;
                                vLine4.ColorIndex = titlecolor;
                                wd.Geometry.Draw(vLine4);
                            }
                        }
                        else if (dStaMin > dCurStaStart && dStaMin < dCurStaEnd)
                        {
                            bdraw = true;
                            linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, linestart.Y, linestart.Z);
                            // When the arc spans the whole view, neither end is visible, so no
                            // verticals are drawn.
                            lineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X + dStaMax - dStaMin, lineend.Y, lineend.Z);
                        }
                        else
                        {
                            // An arc ending at or before dStaMin, or starting at or after dStaMax,
                            // is skipped entirely, labels included.
                            bdraw = false;
                        }
                        if (bdraw == true)
                        {
                            // Resetting both Y values to the baseline replaces any Y carried over
                            // from earlier entities before the offset is added, so the arc line's
                            // height depends only on dRadus, iratio and the band height.
                            lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + origin.Y, lineend.Z);
                            linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + origin.Y, linestart.Z);
                            //绘制特征线
                            vlinestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, linestart.Y + 1000 * iratio / dRadus, vlinestart.Z);
                            vlineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, lineend.Y + 1000 * iratio / dRadus, vlineend.Z);
                            Autodesk.AutoCAD.DatabaseServices.Line vLine6 = new Autodesk.AutoCAD.DatabaseServices.Line(vlinestart, vlineend);
                            vLine6.ColorIndex = titlecolor;
                            vLine6.Layer = strLayer;
                            wd.Geometry.Draw(vLine6);
                            //绘制电子标签R
                            AeccCustomDraw.Logic.CMText vMTex1 = new AeccCustomDraw.Logic.CMText
                            {
                                LayerName = strLayer,
                                Color = (ushort)titlecolor,
                                Align = 8
                            };
                            // The label shows the absolute radius because dRadus carries the
                            // turn-direction sign.
                            string radius = string.Format("R={0}", System.Math.Abs(dRadus).ToString("F3"));
                            vMTex1.TextString = radius;
                            // The R label sits 10% of the text height above the arc offset and the
                            // L label 10% below, centred on the clipped segment.
                            txtPoint = new Autodesk.AutoCAD.Geometry.Point3d((linestart.X + lineend.X) / 2, bandheight / 2 + 1000 * iratio / dRadus + acrxEntryPoint.bandtxtheight * 0.1 + origin.Y, txtPoint.Z);
                            vMTex1.Location = txtPoint;
                            vMTex1.TextHeight = acrxEntryPoint.bandtxtheight;
                            vMTex1.Create(wd);
                            //绘制曲线长度标签
                            AeccCustomDraw.Logic.CMText vMTex2 = new AeccCustomDraw.Logic.CMText
                            {
                                LayerName = strLayer,
                                Color = (ushort)titlecolor,
                                Align = 2
                            };
                            double dLength = 0;
                            dLength = pValidArc.Length;
                            // As with tangents, the length label reports the arc's full Length
                            // even when only part of it lies inside the view.
                            string arclength = string.Format("L={0}", dLength.ToString("F3"));
                            vMTex2.TextString = arclength;
                            vMTex2.TextHeight = acrxEntryPoint.bandtxtheight;
                            txtPoint = new Autodesk.AutoCAD.Geometry.Point3d(txtPoint.X, bandheight / 2 + 1000 * iratio / dRadus - acrxEntryPoint.bandtxtheight * 0.1 + origin.Y, txtPoint.Z);
                            vMTex2.Location = txtPoint;
                            vMTex2.Create(wd);
                        }
                    }
                }
                else if (etype == Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccSpiral)
                {
                    Autodesk.AECC.Interop.Land.IAeccAlignmentSpiral pValidSpiral = (Autodesk.AECC.Interop.Land.IAeccAlignmentSpiral)pEntity;
                    if (pValidSpiral != null)
                    {
                        Autodesk.AECC.Interop.Land.AeccAlignmentSpiralDirectionType vSpiralType;
                        double dRadus = 0;
                        double dLength = 0, dA = 0, dRadusIn = 0, dRadusOut = 0;
                        int spadradius = 0;
                        // Length and A are read once and used only in the labels; the line itself
                        // is built from the station span and the finite end radius.
                        dLength = pValidSpiral.Length;
                        dA = pValidSpiral.A;
                        dRadusIn = pValidSpiral.RadiusIn;
                        // An infinite radius marks the
                        // tangent end of the spiral. spadradius records which end: 0 means
                        // RadiusIn is infinite, so the spiral rises from the baseline, and 1 means
                        // RadiusOut is infinite, so it falls back to the baseline.
                        if (double.IsInfinity(dRadusIn))
                        {
                            dRadusIn = 0;
                            // This assignment keeps spadradius at its default of 0. When neither
                            // end is infinite, the spiral is still treated as starting on the
                            // baseline.
                            spadradius = 0;
                        }
                        dRadusOut = pValidSpiral.RadiusOut;
                        if (double.IsInfinity(dRadusOut))
                        {
                            dRadusOut = 0;
                            spadradius = 1;
                        }
                        vSpiralType = pValidSpiral.Direction;
                        dCurStaStart = pValidSpiral.StartingStation;
                        dCurStaEnd = pValidSpiral.EndingStation;
                        // The signed radius is taken from the finite end. A left-turning spiral is
                        // negated so that it meets its arc on the same side of the baseline.
                        if (spadradius == 0)
                            if (vSpiralType == Autodesk.AECC.Interop.Land.AeccAlignmentSpiralDirectionType.aeccDirectionLeft)
                            {
                                // Example: RadiusIn infinite, RadiusOut 400 and a left turn give
                                // spadradius 0 and dRadus -400; with iratio 2.5 the spiral's far
                                // end sits 6.25 below the baseline, the same height a
                                // counter-clockwise arc of radius 400 gets.
                                dRadus = -1.0 * dRadusOut;
                            }
                            else
                            {
                                dRadus = dRadusOut;
                            }
                        else
                            if (vSpiralType == Autodesk.AECC.Interop.Land.AeccAlignmentSpiralDirectionType.aeccDirectionLeft)
                            dRadus = -1.0 * dRadusIn;
                        else
                            dRadus = dRadusIn;

                        bool bdraw = false;
                        if (dCurStaStart >= dStaMin && dCurStaStart < dStaMax)
                        {
                            // As in the other branches, X is the start station minus dStaMin. In
                            // every case below both Y values are set again, so each spiral line is
                            // built only from its own stations, radius and the view range.
                            linestart = new Autodesk.AutoCAD.Geometry.Point3d(dCurStaStart - dStaMin + origin.X, linestart.Y, linestart.Z);
                            if (dCurStaEnd >= dStaMin && dCurStaEnd <= dStaMax)
                            {
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(dCurStaEnd - dStaMin + origin.X, lineend.Y, lineend.Z);
                                if (spadradius == 0)
                                {
                                    // Rising case, fully visible: the line runs from the baseline
                                    // at the start station to the full offset at the end station.
                                    // Example: bandheight 20 and an offset of -6.25 give Y values
                                    // 10 and 3.75 above origin.Y.
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + origin.Y, linestart.Z);
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, lineend.Z);
                                }
                                else
                                {
                                    // Falling case, fully visible: the line starts at the full
                                    // offset and returns to the baseline at the end station,
                                    // mirroring the rising case.
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + origin.Y, lineend.Z);
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, linestart.Z);
                                }
                            }
                            else
                            {
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X + dStaMax - dCurStaStart, lineend.Y, lineend.Z);
                                if (spadradius == 0)
                                {
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + origin.Y, linestart.Z);
                                    // For a spiral cut at dStaMax, the end height is scaled by the
                                    // visible fraction (dStaMax - start) / (end - start), which
                                    // scales the offset above the baseline. Example: bandheight 20,
                                    // offset 8, half visible gives 10 + 4 above origin.Y.
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + 1000 * iratio / dRadus * (dStaMax - dCurStaStart) / (dCurStaEnd - dCurStaStart) + origin.Y, lineend.Z);
                                }
                                else
                                {
                                    // In the falling case, the remaining fraction (end - dStaMax)
                                    // / length scales the cut end's height; the start keeps the full offset.
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + 1000 * iratio / dRadus * (dCurStaEnd - dStaMax) / (dCurStaEnd - dCurStaStart) + origin.Y, lineend.Z);
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, linestart.Z);
                                }
                            }
                            bdraw = true;
                        }
                        else if (dCurStaEnd > dStaMin && dCurStaEnd < dStaMax)
                        {
                            bdraw = true;
                            linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, linestart.Y, linestart.Z);
                            lineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X + dCurStaEnd - dStaMin, lineend.Y, lineend.Z);
                            if (spadradius == 0)
                            {
                                // When only the spiral's end is in view, the start height uses the
                                // fraction already travelled at dStaMin.
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + 1000 * iratio / dRadus * (dStaMin - dCurStaStart) / (dCurStaEnd - dCurStaStart) + origin.Y, linestart.Z);
                                // Example: a rising spiral from 900 to 1100 with offset 8, band
                                // height 20 and dStaMin 1000 starts at 10 + 8 * 100 / 200 = 14 at
                                // the band's left edge and ends at 18 at X 100.
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, (bandheight / 2 + 1000 * iratio / dRadus) + origin.Y, lineend.Z);
                            }
                            else
                            {
                                // Falling case with only the end visible: the end sits on the
                                // baseline and the start takes the fraction still to travel, (end
                                // - dStaMin) / length, of the full offset; for a spiral from 900
                                // to 1100 in a view from 1000 that is half the offset.
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + origin.Y, lineend.Z);
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + 1000 * iratio / dRadus * (dCurStaEnd - dStaMin) / (dCurStaEnd - dCurStaStart) + origin.Y, linestart.Z);
                            }
                        }
                        else if (dStaMin > dCurStaStart && dStaMin < dCurStaEnd)
                        {
                            bdraw = true;
                            // The view lies wholly inside the spiral, so both ends are
                            // interpolated: rising uses the travelled fractions at dStaMin and
                            // dStaMax, falling the remaining ones. Example: a rising spiral from
                            // 800 to 1800 over a view of 1000 to 1500 takes 0.2 and 0.7 of the
                            // offset.
                            linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, linestart.Y, linestart.Z);
                            lineend = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X + dStaMax - dStaMin, lineend.Y, lineend.Z);
                            if (spadradius == 0)
                            {
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + 1000 * iratio / dRadus * (dStaMin - dCurStaStart) / (dCurStaEnd - dCurStaStart) + origin.Y, linestart.Z);
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + 1000 * iratio / dRadus * (dStaMax - dCurStaStart) / (dCurStaEnd - dCurStaStart) + origin.Y, lineend.Z);
                            }
                            else
                            {
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + 1000 * iratio / dRadus * (dCurStaEnd - dStaMax) / (dCurStaEnd - dCurStaStart) + origin.Y, lineend.Z);
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + 1000 * iratio / dRadus * (dCurStaEnd - dStaMin) / (dCurStaEnd - dCurStaStart) + origin.Y, linestart.Z);
                            }
                        }
                        else
                        {
                            // A spiral ending at or before dStaMin or starting at or after dStaMax
                            // draws nothing.
                            bdraw = false;
                        }
                        if (bdraw == true)
                        {
                            // The drawn Line copies X and Y from the two clipped ends; the labels
                            // below use the same two points for their slope and midpoint.
                            vlinestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, linestart.Y, vlinestart.Z);
                            vlineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, lineend.Y, vlineend.Z);
                            Autodesk.AutoCAD.DatabaseServices.Line vLine7 = new Autodesk.AutoCAD.DatabaseServices.Line(vlinestart, vlineend);
                            vLine7.ColorIndex = titlecolor;
                            vLine7.Layer = strLayer;
                            wd.Geometry.Draw(vLine7);
                            //绘制标签
                            AeccCustomDraw.Logic.CMText vMTex1 = new AeccCustomDraw.Logic.CMText
                            {
                                LayerName = strLayer,
                                Color = (ushort)titlecolor,
                                Align = 8
                            };
                            // The A label shows the absolute value of A with three decimals, so an
                            // A of 250 reads A=250.000.
                            string d_a = string.Format("A={0}", System.Math.Abs(dA).ToString("F3"));
                            vMTex1.TextString = d_a;
                            // The label angle is the slope of the clipped spiral line in degrees.
                            // A zero-width clipped segment divides by zero here and in k1.
                            vMTex1.Angle = 180 * System.Math.Atan((lineend.Y - linestart.Y) / (lineend.X - linestart.X)) / System.Math.PI;
                            // Atan keeps the angle strictly between -90 and 90 degrees, so the
                            // text follows the line's slope without turning upside down: a rise of
                            // 4 over a run of 100 gives about 2.29 degrees.
                            vMTex1.TextHeight = acrxEntryPoint.bandtxtheight;
                            txtPoint = new Autodesk.AutoCAD.Geometry.Point3d((linestart.X + lineend.X) / 2, (lineend.Y + linestart.Y) / 2, txtPoint.Z);
                            // k1 is the same slope that set the angle; it feeds the normal offset
                            // used to place both labels.
                            double k1 = (lineend.Y - linestart.Y) / (lineend.X - linestart.X);
                            // The point is moved by 10% of the text height along the unit normal
                            // (-k, 1) / sqrt(1 + k^2). The A label goes on the upper side of the
                            // sloped line and the L label on the lower side.
                            Autodesk.AutoCAD.Geometry.Point3d acrxEntryPointPoint1 = new Autodesk.AutoCAD.Geometry.Point3d(txtPoint.X - acrxEntryPoint.bandtxtheight * 0.1 * k1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Y + acrxEntryPoint.bandtxtheight * 0.1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Z);
                            vMTex1.Location = acrxEntryPointPoint1;
                            vMTex1.Create(wd);
                            //绘制曲线长度标签
                            AeccCustomDraw.Logic.CMText vMTex2 = new AeccCustomDraw.Logic.CMText
                            {
                                LayerName = strLayer,
                                Color = (ushort)titlecolor,
                                Align = 2,
                                Angle = 180 * System.Math.Atan((lineend.Y - linestart.Y) / (lineend.X - linestart.X)) / System.Math.PI
                            };
                            string arclength = string.Format("L={0}", dLength.ToString("F3"));
                            vMTex2.TextString = arclength;
                            vMTex2.TextHeight = acrxEntryPoint.bandtxtheight;
                            // The L label uses the opposite normal, (k, -1) / sqrt(1 + k^2),
                            // scaled by 10% of the text height. Example: with k1 0 the two labels
                            // move straight up and down by 0.1 height; with k1 1 each moves about
                            // 0.0707 height along each axis.
                            Autodesk.AutoCAD.Geometry.Point3d acrxEntryPointPoint2 = new Autodesk.AutoCAD.Geometry.Point3d(txtPoint.X + acrxEntryPoint.bandtxtheight * 0.1 * k1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Y - acrxEntryPoint.bandtxtheight * 0.1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Z);
                            vMTex2.Location = acrxEntryPointPoint2;
                            vMTex2.Create(wd);
                        }
                    }
                }
                else if (etype == Autodesk.AECC.Interop.Land.AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup)
                {
                    Autodesk.AECC.Interop.Land.IAeccAlignmentSCSGroup pScs = (Autodesk.AECC.Interop.Land.IAeccAlignmentSCSGroup)pEntity;
                    if (pScs != null)
                    {
                        Autodesk.AECC.Interop.Land.IAeccAlignmentSpiral perScs, perScz;
                        Autodesk.AECC.Interop.Land.IAeccAlignmentArc perArc;
                        perScs = pScs.SpiralIn;
                        perArc = pScs.Arc;
                        perScz = pScs.SpiralOut;
                        // A group with any of its entry spiral, arc or exit spiral null draws
                        // nothing, and linestart and lineend keep the values the previous entity
                        // left.
                        if (perScs != null && perScz != null && perArc != null)
                        {
                            double dRadus = 0;
                            // The same signed radius sets the heights of all three parts, so the
                            // entry spiral, the arc and the exit spiral stay on one side of the
                            // baseline.
                            dRadus = perArc.Radius;
                            // A spiral-curve-spiral group is drawn in three parts: entry spiral
                            // (fore), arc (bsuffix) and exit spiral (ssuffix). Each part is
                            // clipped separately to the view.
                            bool fore = true;
                            bool bsuffix = true;
                            bool ssuffix = true;
                            double scslenth = 0;
                            double scslenth1 = 0;
                            double arclenth = 0;
                            // dCurStaStart becomes the arc start and arclenth the arc end. Despite
                            // the name, arclenth holds a station, not a length. When a spiral has
                            // zero length, the arc boundary falls back to the group's own start or
                            // end.
                            dCurStaStart = pScs.StartingStation;
                            arclenth = pScs.EndingStation;
                            scslenth = perScs.Length;
                            // A spiral length of zero or less means that side of the group has no
                            // spiral: the arc boundary on that side stays at the group boundary,
                            // and that spiral's labels are skipped later.
                            scslenth1 = perScz.Length;
                            if (scslenth > 0)
                            {
                                dCurStaStart = perScs.EndingStation;
                                // The entry spiral's direction sets the radius sign for the
                                // whole group; without an entry spiral, the arc's own turn does.
                                if (perScs.Direction == Autodesk.AECC.Interop.Land.AeccAlignmentSpiralDirectionType.aeccDirectionLeft)
                                    dRadus = -1 * dRadus;
                            }
                            else if (!perArc.Clockwise)
                                dRadus = -1 * dRadus;
                            // Example: a group from 1000 to 1400 with a 100-long entry spiral and
                            // an 80-long exit spiral sets dCurStaStart to the entry spiral's end
                            // and arclenth to the exit spiral's start, for instance 1100 and 1320,
                            // leaving the arc from 1100 to 1320.
                            if (scslenth1 > 0)
                            {
                                arclenth = perScz.StartingStation;
                            }
                            // LinStart and LinEnd are the outer ends of the group, where the entry
                            // spiral leaves the baseline and where the exit spiral returns to it.
                            double LinStart = 0;
                            double LinEnd = 0;
                            LinStart = pScs.StartingStation;
                            LinEnd = pScs.EndingStation;
                            if (LinStart >= dStaMin && LinStart < dStaMax)
                            {
                                // The group start is visible, so the entry spiral starts on the
                                // baseline at LinStart; its Z is set to 0 here while lineend keeps
                                // its previous Z.
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(LinStart - dStaMin + origin.X, bandheight / 2 + origin.Y, 0);
                                if (dCurStaStart >= dStaMin && dCurStaStart < dStaMax)
                                {
                                    // Unlike the standalone spiral, the entry spiral here is
                                    // interpolated as baseline + fraction * offset, so a clipped
                                    // end lies proportionally between the baseline and the arc
                                    // offset.
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(dCurStaStart - dStaMin + origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, lineend.Z);
                                }
                                else
                                {
                                    // Example: with LinStart 1400, the arc starting at 1600,
                                    // dStaMax 1500, offset 8 and band height 20, the cut end lies
                                    // at X 1500 - dStaMin and Y 10 + 100 * 8 / 200 = 14 above
                                    // origin.Y.
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(dStaMax - dStaMin + origin.X, lineend.Y, lineend.Z);
                                    // A zero-length entry spiral has no slope to interpolate, so
                                    // the clipped end is placed at the full arc offset and the
                                    // division by zero is avoided.
                                    if (dCurStaStart - LinStart == 0)
                                        lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, lineend.Z);
                                    else
                                        lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + (dStaMax - LinStart) * (1000 * iratio / dRadus) / (dCurStaStart - LinStart) + origin.Y, lineend.Z);
                                }
                            }
                            else if (dCurStaStart > dStaMin && dCurStaStart < dStaMax)
                            {
                                // linestart here starts from the previous entity's X and Z. Only
                                // its recomputed Y is kept, and X is then reset to the origin.
                                if (dCurStaStart - LinStart == 0)
                                {
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, linestart.Z);
                                }
                                else
                                {
                                    // Example: LinStart 900, arc start 1100, dStaMin 1000 and
                                    // offset 8 give 10 + 100 * 8 / 200 = 14 at the band's left
                                    // edge, rising to the full 18 where the arc begins.
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + (dStaMin - LinStart) * (1000 * iratio / dRadus) / (dCurStaStart - LinStart) + origin.Y, linestart.Z);
                                }
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, linestart.Y, 0);
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(dCurStaStart - dStaMin + origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, 0);
                            }
                            else if (dStaMin > LinStart && dStaMin < dCurStaStart)
                            {
                                // This case is reached when the view starts inside the entry
                                // spiral and, since the previous test failed, the arc starts at or
                                // after dStaMax, so both ends of the visible piece are
                                // interpolated on the same slope.
                                if (dCurStaStart - LinStart == 0)
                                {
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, linestart.Z);
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, lineend.Z);
                                }
                                else
                                {
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + (dStaMin - LinStart) * (1000 * iratio / dRadus) / (dCurStaStart - LinStart) + origin.Y, linestart.Z);
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + (dStaMax - LinStart) * (1000 * iratio / dRadus) / (dCurStaStart - LinStart) + origin.Y, lineend.Z);
                                }
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, linestart.Y, 0);
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(dStaMax - dStaMin + origin.X, lineend.Y, 0);
                            }
                            else
                            {
                                // fore is false when the entry spiral lies wholly outside the
                                // view, ending at or before dStaMin or starting at or after
                                // dStaMax.
                                fore = false;
                            }
                            if (fore == true)
                            {

                                // With a zero-length entry spiral and the group start in view,
                                // dCurStaStart equals LinStart, so this Line is vertical, running
                                // from the baseline up to the arc offset.
                                Autodesk.AutoCAD.DatabaseServices.Line vLine7 = new Autodesk.AutoCAD.DatabaseServices.Line(linestart, lineend);
                                vLine7.Layer = strLayer;
                                vLine7.ColorIndex = titlecolor;
                                wd.Geometry.Draw(vLine7);

                                double dLength = perScs.Length;
                                // A zero-length entry spiral still draws its degenerate line, but
                                // gets no labels.
                                if (dLength > 0)
                                {
                                    AeccCustomDraw.Logic.CMText vMTex1 = new AeccCustomDraw.Logic.CMText
                                    {
                                        LayerName = strLayer,
                                        Color = (ushort)titlecolor,
                                        Angle = 180 * System.Math.Atan((lineend.Y - linestart.Y) / (lineend.X - linestart.X)) / System.Math.PI,
                                        Align = 8
                                    };
                                    double dA = 0;
                                    dA = perScs.A;
                                    // Unlike the standalone spiral label, A is formatted here
                                    // without taking its absolute value.
                                    string stext_a = string.Format("A={0}", dA.ToString("F3"));
                                    vMTex1.TextString = stext_a;
                                    vMTex1.TextHeight = acrxEntryPoint.bandtxtheight;
                                    txtPoint = new Autodesk.AutoCAD.Geometry.Point3d((linestart.X + lineend.X) / 2, (lineend.Y + linestart.Y) / 2, txtPoint.Z);
                                    double k1 = (lineend.Y - linestart.Y) / (lineend.X - linestart.X);
                                    Autodesk.AutoCAD.Geometry.Point3d point1 = new Autodesk.AutoCAD.Geometry.Point3d(txtPoint.X - acrxEntryPoint.bandtxtheight * 0.1 * k1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Y + acrxEntryPoint.bandtxtheight * 0.1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Z);
                                    vMTex1.Location = point1;
                                    vMTex1.Create(wd);
                                    //绘制曲线长度标签
                                    AeccCustomDraw.Logic.CMText vMTex2 = new AeccCustomDraw.Logic.CMText
                                    {
                                        LayerName = strLayer,
                                        Color = (ushort)titlecolor,
                                        Align = 2,
                                        Angle = 180 * System.Math.Atan((lineend.Y - linestart.Y) / (lineend.X - linestart.X)) / System.Math.PI
                                    };
                                    string arclength = string.Format("L={0}", dLength.ToString("F3"));
                                    vMTex2.TextString = arclength;
                                    vMTex2.TextHeight = acrxEntryPoint.bandtxtheight;
                                    point1 = new Autodesk.AutoCAD.Geometry.Point3d(txtPoint.X + acrxEntryPoint.bandtxtheight * 0.1 * k1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Y - acrxEntryPoint.bandtxtheight * 0.1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Z);
                                    vMTex2.Location = point1;
                                    vMTex2.Create(wd);
                                }
                            }
                            // The arc is always horizontal at the offset height. Its end test uses
                            // < dStaMax, so an arc ending exactly at the view end is clipped to
                            // dStaMax, which gives the same X.
                            if (dCurStaStart >= dStaMin && dCurStaStart < dStaMax)
                            {
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(dCurStaStart - dStaMin + origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, linestart.Z);
                                if (arclenth >= dStaMin && arclenth < dStaMax)
                                {
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(arclenth - dStaMin + origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, lineend.Z);
                                }
                                else
                                {
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(dStaMax - dStaMin + origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, lineend.Z);
                                }
                            }
                            else if (arclenth > dStaMin && arclenth < dStaMax)
                            {
                                // Only the arc's end is in view, so the line runs from the left
                                // edge at the offset height to arclenth.
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, 0);
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(arclenth - dStaMin + origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, 0);
                            }
                            else if (dStaMin > dCurStaStart && dStaMin < arclenth)
                            {
                                // The arc covers the whole view, so it spans the full band width
                                // at the offset height.
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, 0);
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(dStaMax - dStaMin + origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, 0);
                            }
                            else
                            {
                                // bsuffix is false when none of the three tests matches, which
                                // includes an arc ending before dStaMin or starting at or after
                                // dStaMax.
                                bsuffix = false;
                            }
                            if (bsuffix == true)
                            {
                                Autodesk.AutoCAD.DatabaseServices.Line vLine7 = new Autodesk.AutoCAD.DatabaseServices.Line(linestart, lineend);
                                vLine7.Layer = strLayer;
                                vLine7.ColorIndex = titlecolor;
                                wd.Geometry.Draw(vLine7);

                                AeccCustomDraw.Logic.CMText vMTex1 = new AeccCustomDraw.Logic.CMText
                                {
                                    LayerName = strLayer,
                                    Color = (ushort)titlecolor,
                                    Align = 8
                                };
                                // The radius is labelled only on the arc portion, as an absolute
                                // value because dRadus may be negated.
                                string radius = string.Format("R={0}", System.Math.Abs(dRadus).ToString("F3"));
                                vMTex1.TextString = radius;
                                // The R label is centred on the visible arc piece, 10% of the text
                                // height above its line, whose Y is the offset height; the L label
                                // below keeps the same X.
                                txtPoint = new Autodesk.AutoCAD.Geometry.Point3d((linestart.X + lineend.X) / 2, linestart.Y + acrxEntryPoint.bandtxtheight * 0.1, txtPoint.Z);
                                vMTex1.Location = txtPoint;
                                vMTex1.TextHeight = acrxEntryPoint.bandtxtheight;
                                vMTex1.Create(wd);
                                //绘制曲线长度标签
                                AeccCustomDraw.Logic.CMText vMTex2 = new AeccCustomDraw.Logic.CMText
                                {
                                    Color = (ushort)titlecolor,
                                    LayerName = strLayer,
                                    Align = 2
                                };
                                double dLength = 0;
                                // The length shown is the arc part's full Length, not the visible
                                // piece and not the whole group.
                                dLength = perArc.Length;
                                string arclength = string.Format("L={0}", dLength.ToString("F3"));
                                vMTex2.TextString = arclength;
                                txtPoint = new Autodesk.AutoCAD.Geometry.Point3d(txtPoint.X, linestart.Y - acrxEntryPoint.bandtxtheight * 0.1, txtPoint.Z);
                                vMTex2.Location = txtPoint;
                                vMTex2.TextHeight = acrxEntryPoint.bandtxtheight;
                                vMTex2.Create(wd);
                            }
                            // The exit spiral goes from the arc offset down to the baseline at
                            // LinEnd. A clipped end is interpolated by the remaining distance
                            // (LinEnd - station) / (LinEnd - arclenth).
                            if (arclenth >= dStaMin && arclenth < dStaMax)
                            {
                                // The exit spiral starts at the arc end on the offset height; its
                                // Z is set to 0 here, while a kept lineend Z comes from the
                                // previous point.
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(arclenth - dStaMin + origin.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, 0);
                                if (LinEnd >= dStaMin && LinEnd < dStaMax)
                                {
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(LinEnd - dStaMin + origin.X, bandheight / 2 + origin.Y, lineend.Z);
                                }
                                else
                                {
                                    // Example: arc end 1320, group end 1400, dStaMax 1360, offset
                                    // 8 and band height 20 put the cut end at 10 + 40 * 8 / 80 =
                                    // 14 above origin.Y, halfway down the exit spiral.
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(dStaMax - dStaMin + origin.X, lineend.Y, lineend.Z);
                                    // A zero-length exit spiral has no slope to interpolate, so
                                    // the cut end goes straight to the baseline and the division
                                    // by zero is avoided.
                                    if (LinEnd - arclenth == 0)
                                        lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + origin.Y, lineend.Z);
                                    else
                                        lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + (LinEnd - dStaMax) * (1000 * iratio / dRadus) / (LinEnd - arclenth) + origin.Y, lineend.Z);
                                }
                            }
                            else if (LinEnd > dStaMin && LinEnd < dStaMax)
                            {
                                // Only the exit spiral's end is in view: the start height is
                                // interpolated at dStaMin by the remaining distance and its X is
                                // then reset to the left edge. Example: arc end 1320, group end
                                // 1400, dStaMin 1360 and offset 8 give 10 + 40 * 8 / 80 = 14.
                                if (LinEnd - arclenth == 0)
                                {
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, linestart.Z);
                                }
                                else
                                {
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + (LinEnd - dStaMin) * (1000 * iratio / dRadus) / (LinEnd - arclenth) + origin.Y, linestart.Z);
                                }
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, linestart.Y, 0);
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(LinEnd - dStaMin + origin.X, bandheight / 2 + origin.Y, 0);
                            }
                            else if (dStaMin > arclenth && dStaMax < LinEnd)
                            {
                                // This case needs the view strictly inside the exit spiral, with
                                // dStaMin after the arc end and dStaMax before the group end; both
                                // visible ends are then interpolated on the same falling slope.
                                if (LinEnd - arclenth == 0)
                                {
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, linestart.Z);
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + 1000 * iratio / dRadus + origin.Y, lineend.Z);
                                }
                                else
                                {
                                    linestart = new Autodesk.AutoCAD.Geometry.Point3d(linestart.X, bandheight / 2 + (LinEnd - dStaMin) * (1000 * iratio / dRadus) / (LinEnd - arclenth) + origin.Y, linestart.Z);
                                    lineend = new Autodesk.AutoCAD.Geometry.Point3d(lineend.X, bandheight / 2 + (LinEnd - dStaMax) * (1000 * iratio / dRadus) / (LinEnd - arclenth) + origin.Y, lineend.Z);
                                }
                                linestart = new Autodesk.AutoCAD.Geometry.Point3d(origin.X, linestart.Y, 0);
                                lineend = new Autodesk.AutoCAD.Geometry.Point3d(dStaMax - dStaMin + origin.X, lineend.Y, 0);
                            }
                            else
                            {
                                // ssuffix is false when none of the three tests matches, which
                                // includes an exit spiral lying wholly before the view or starting
                                // at or after dStaMax.
                                ssuffix = false;
                            }
                            if (ssuffix == true)
                            {
                                Autodesk.AutoCAD.DatabaseServices.Line vLine7 = new Autodesk.AutoCAD.DatabaseServices.Line(linestart, lineend);
                                vLine7.Layer = strLayer;
                                vLine7.ColorIndex = titlecolor;
                                wd.Geometry.Draw(vLine7);

                                // As with the entry spiral, an exit spiral of zero length draws
                                // only its line, without labels.
                                double dLength = perScz.Length;
                                if (dLength > 0)
                                {
                                    AeccCustomDraw.Logic.CMText vMTex1 = new AeccCustomDraw.Logic.CMText
                                    {
                                        LayerName = strLayer,
                                        Color = (ushort)titlecolor,
                                        Angle = 180 * System.Math.Atan((lineend.Y - linestart.Y) / (lineend.X - linestart.X)) / System.Math.PI,
                                        Align = 8
                                    };
                                    double dA = 0;
                                    dA = perScz.A;
                                    string stext_a = string.Format("A={0}", dA.ToString("F3"));
                                    vMTex1.TextString = stext_a;
                                    vMTex1.TextHeight = acrxEntryPoint.bandtxtheight;
                                    txtPoint = new Autodesk.AutoCAD.Geometry.Point3d((linestart.X + lineend.X) / 2, (lineend.Y + linestart.Y) / 2, txtPoint.Z);
                                    // The exit spiral's labels reuse the standalone spiral's slope
                                    // and normal placement, so A sits on the upper side of its
                                    // falling line and L on the lower side.
                                    double k1 = (lineend.Y - linestart.Y) / (lineend.X - linestart.X);
                                    Autodesk.AutoCAD.Geometry.Point3d acrxEntryPointPoint1 = new Autodesk.AutoCAD.Geometry.Point3d(txtPoint.X - acrxEntryPoint.bandtxtheight * 0.1 * k1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Y + acrxEntryPoint.bandtxtheight * 0.1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Z);
                                    vMTex1.Location = acrxEntryPointPoint1;
                                    vMTex1.Create(wd);
                                    //绘制曲线长度标签
                                    AeccCustomDraw.Logic.CMText vMTex2 = new AeccCustomDraw.Logic.CMText
                                    {
                                        Color = (ushort)titlecolor,
                                        LayerName = strLayer,
                                        Align = 2,
                                        Angle = 180 * System.Math.Atan((lineend.Y - linestart.Y) / (lineend.X - linestart.X)) / System.Math.PI
                                    };
                                    string arclength = string.Format("L={0}", dLength.ToString("F3"));
                                    vMTex2.TextString = arclength;
                                    vMTex2.TextHeight = acrxEntryPoint.bandtxtheight;
                                    Autodesk.AutoCAD.Geometry.Point3d acrxEntryPointPoint2 = new Autodesk.AutoCAD.Geometry.Point3d(txtPoint.X + acrxEntryPoint.bandtxtheight * 0.1 * k1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Y - acrxEntryPoint.bandtxtheight * 0.1 / System.Math.Sqrt(1 + k1 * k1), txtPoint.Z);
                                    vMTex2.Location = acrxEntryPointPoint2;
                                    vMTex2.Create(wd);
                                }
                            }
                        }
                    }
                }
            }
        }
    }
}
