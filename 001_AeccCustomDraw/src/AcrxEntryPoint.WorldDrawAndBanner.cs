using System;
using System.Collections.Generic;
using AeccCustomDraw.Logic;
using Autodesk.AECC.Interop.Land;
using Autodesk.AECC.Interop.UiLand;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.Civil.DatabaseServices;

namespace AeccCustomDraw
{
    public partial class AcrxEntryPoint : DrawableOverrule
    {
        /// <summary>Tick size of the band label style last read by getBandStyle, in drawing units.</summary>
        private double bandtxtjiku;

        /// <summary>
        /// Draws the profile view itself, then the left axis and banner from the graph origin (view
        /// start station at the lowest elevation), then each band of the band set from its own origin:
        /// the bands hang one below the other under the graph, each after its gap.
        /// </summary>
        public override bool WorldDraw(Drawable drawable, WorldDraw wd)
        {
            bool ret = base.WorldDraw(drawable, wd);
            if (IsAcadInstanceNull())
            {
                Initialize();
            }
            ProfileView view = drawable as ProfileView;
            IAeccProfileView pv = null;
            IAeccAlignment pAlign = null;
            if (view == null || aeccApp == null || !GetInterface((IAeccDocument)aeccApp.ActiveDocument, view, ref pv, ref pAlign))
            {
                return ret;
            }
            double x, y;
            object lines;
            pv.FindXYAtStationAndElevation(pv.StationStart, pv.ElevationMin, out x, out y, out lines);
            Point3d origin = new Point3d(x, y, 0);
            JPAeccProfileViewDraw(view, origin, drawable, wd);
            double bandY = origin.Y;
            for (int i = 0; i < pv.BandSet.Count; i++)
            {
                IAeccProfileViewBandSetItem item = pv.BandSet.Item(i);
                bandY -= processunits(item.Gap + item.BandStyle.Height);
                JPAeccProfileViewBandDraw(view, new Point3d(origin.X, bandY, 0), i, wd);
            }
            return ret;
        }

        /// <summary>
        /// Collects the stations a tick band labels, over the whole alignment: every minor increment
        /// (stepped in displayed stations through getNextSta, restarting at each station equation),
        /// the start and end of each geometry element, and the PVIs of both band profiles. stations
        /// gets the raw stations and newstations the displayed ones, both ascending without repeats;
        /// stapro pairs them (oldval raw, newval displayed), sorted by oldval.
        /// </summary>
        private void getAllStation(IAeccProfileView view, IAeccProfile profile1, IAeccProfile profile2,
            ref List<double> stations, ref List<double> newstations, ref List<STAPRO> stapro)
        {
            IAeccAlignment align = view.Parent;
            IAeccStationEquations eqs = align.StationEquations;
            double raw = align.StartingStation;
            double rawEnd = align.EndingStation;

            AddStation(0, raw, ref eqs, ref stations, ref newstations, ref stapro);
            while (raw < rawEnd - 0.00001)
            {
                double disp = getChangedSta(raw, ref eqs);
                AeccStationEquationType type = AeccStationEquationType.aeccStationEquationIncreasing;
                double nextEq = rawEnd;
                for (int k = 0; k < eqs.Count; k++)
                {
                    if (eqs.Item(k).RawStationBack <= raw)
                    {
                        type = eqs.Item(k).Type;
                    }
                    else
                    {
                        nextEq = Math.Min(nextEq, eqs.Item(k).RawStationBack);
                        break;
                    }
                }
                double next = getNextSta(majorval, minorval, disp, type);
                if (next == disp)
                {
                    break;
                }
                raw = Math.Min(raw + Math.Abs(next - disp), nextEq);
                AddStation(0, raw, ref eqs, ref stations, ref newstations, ref stapro);
            }

            IAeccAlignmentEntities ents = align.Entities;
            for (int i = 0; i < ents.Count; i++)
            {
                IAeccAlignmentEntity ent = ents.Item(i);
                AddStation(1, ent.StartingStation, ref eqs, ref stations, ref newstations, ref stapro);
                AddStation(1, ent.EndingStation, ref eqs, ref stations, ref newstations, ref stapro);
                if (ent.Type == AeccAlignmentEntityType.aeccSpiralCurveSpiralGroup)
                {
                    AddStation(1, ((IAeccAlignmentSCSGroup)ent).Arc.StartingStation, ref eqs, ref stations, ref newstations, ref stapro);
                    AddStation(1, ((IAeccAlignmentSCSGroup)ent).Arc.EndingStation, ref eqs, ref stations, ref newstations, ref stapro);
                }
            }

            foreach (IAeccProfile prof in new[] { profile1, profile2 })
            {
                if (prof == null)
                {
                    continue;
                }
                for (int i = 0; i < prof.PVIs.Count; i++)
                {
                    AddStation(2, prof.PVIs.Item(i).Station, ref eqs, ref stations, ref newstations, ref stapro);
                }
            }
        }

        /// <summary>Inserts one raw station in order unless it is already there (within 0.00001).</summary>
        private void AddStation(int type, double raw, ref IAeccStationEquations eqs,
            ref List<double> stations, ref List<double> newstations, ref List<STAPRO> stapro)
        {
            int pos = 0;
            if (SearchSokuDen(ref stations, raw, ref pos) != -1)
            {
                return;
            }
            stations.Insert(pos, raw);
            double newval = getChangedSta(raw, ref eqs);
            SearchSokuDenPro(ref stapro, raw, ref pos);
            stapro.Insert(pos, new STAPRO(type, raw, newval));
            if (SearchSokuDen1(ref newstations, newval, ref pos) == -1)
            {
                newstations.Insert(pos, newval);
            }
        }

        #region banner

        /// <summary>JH banner: the 20 x 30 scale triangle above the top of the elevation axis.</summary>
        private void drawbanner1(IAeccProfileView pProfileview, double verscale, ref Point3d originpnt, bool isOverrideDraw, WorldDraw wd)
        {
            drawbannertriangle(pProfileview, verscale, originpnt, isOverrideDraw, 0);
        }

        /// <summary>MLIT banner: the flat scale triangle with its slope mark "S".</summary>
        private void drawbanner2(IAeccProfileView pProfileview, double verscale, ref Point3d originpnt, bool isOverrideDraw, WorldDraw wd)
        {
            drawbannertriangle(pProfileview, verscale, originpnt, isOverrideDraw, 1);
        }

        /// <summary>HRDB banner: as the MLIT one.</summary>
        private void drawbanner(IAeccProfileView pProfileview, double verscale, ref Point3d originpnt, bool isOverrideDraw, WorldDraw wd)
        {
            drawbannertriangle(pProfileview, verscale, originpnt, isOverrideDraw, 1);
        }

        /// <summary>
        /// The triangle's right corner sits 5 (times dimscale) left of the axis and above its top, in
        /// the axis' colour and layer. The 2009 styles draw their own banner.
        /// </summary>
        private void drawbannertriangle(IAeccProfileView pProfileview, double verscale, Point3d originpnt, bool isOverrideDraw, int flag)
        {
            if (isOverrideDraw)
            {
                return;
            }
            AeccDisplayStyle axisStyle = pProfileview.Style.LeftAxis.DisplaySyle2d;
            double top = (pProfileview.ElevationMax - pProfileview.ElevationMin) * verscale;
            Point3d rightpos = new Point3d(originpnt.X - offsetval - processscale(5.0), originpnt.Y + top + processscale(5.0), 0);
            drawtriangle(rightpos, verscale, flag, 2.5, axisStyle.Color, axisStyle.Layer);
        }

        #endregion
    }
}
