using System;
using System.Collections.Generic;
using System.Linq;
using AeccCustomDraw.Logic;
using Autodesk.AECC.Interop.Land;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.Civil.DatabaseServices;

namespace AeccCustomDraw
{
    public partial class AcrxEntryPoint : DrawableOverrule
    {
        #region 縦断線形・補正帯

        /// <summary>MLIT vertical geometry band: grade lines with grade and length, PVI stations.</summary>
        private static void drawjudansenkei(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            acrxEntryPoint.DrawVerticalGeometryBand(profileView, nBandIndex, varOriginBand, Is2009, wd, 0);
        }

        /// <summary>JH vertical geometry band: as MLIT, plus the length and radius of each vertical curve.</summary>
        private static void drawjudansenkei1(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            acrxEntryPoint.DrawVerticalGeometryBand(profileView, nBandIndex, varOriginBand, Is2009, wd, 1);
        }

        /// <summary>HRDB vertical geometry band: as MLIT, with a station marker (elevation, station) at each PVI.</summary>
        private static void drawjudansenkei2(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            acrxEntryPoint.DrawVerticalGeometryBand(profileView, nBandIndex, varOriginBand, Is2009, wd, 2);
        }

        /// <summary>HRDB provisional formation level band: the elevation of the band's second profile.</summary>
        private static void drawkarikimentaka(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            acrxEntryPoint.DrawCorrectionBand(profileView, nBandIndex, varOriginBand, Is2009, wd, 0);
        }

        /// <summary>HRDB correction band: the formation level (first profile) less the provisional one (second profile).</summary>
        private static void drawhoseichi(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            acrxEntryPoint.DrawCorrectionBand(profileView, nBandIndex, varOriginBand, Is2009, wd, 1);
        }

        /// <summary>HRDB correction graph: the correction plotted about the band's middle line at the view's vertical scale.</summary>
        private static void drawhoseikubun(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009, WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            acrxEntryPoint.DrawCorrectionBand(profileView, nBandIndex, varOriginBand, Is2009, wd, 2);
        }

        /// <summary>
        /// The common start of a band, as in the tick bands: band height, layer (title text style),
        /// view range as back stations, origin (2009: the view's X at the start station; else the
        /// frame is drawn), and colour, text height and format from the band style.
        /// </summary>
        private void BeginBand(IAeccProfileView pv, int nBandIndex, string styletype, bool Is2009, WorldDraw wd,
            ref Point3d origin, out double height, out double sta1, out double sta2, out string layer, out int color,
            out IAeccProfile prof1, out IAeccProfile prof2)
        {
            IAeccStationEquations eqs = pv.Parent.StationEquations;
            height = processunits(pv.BandSet.Item(nBandIndex).BandStyle.Height);
            IAeccDisplayStyle border = null, box = null, text = null;
            IAeccBandTitleStyle title = null;
            string titletxt = string.Empty;
            prof1 = null;
            prof2 = null;
            getBandCommonStyle(pv, nBandIndex, ref border, ref box, ref text, ref title, ref titletxt, ref prof1, ref prof2);
            layer = text.Layer;
            sta1 = getBackSta1(pv.StationStart, ref eqs);
            sta2 = getBackSta(pv.StationEnd, ref eqs);
            if (Is2009)
            {
                double x, y;
                object lines;
                pv.FindXYAtStationAndElevation(sta1, 0.0, out x, out y, out lines);
                origin = new Point3d(x, origin.Y, origin.Z);
            }
            else
            {
                DrawObiFrame(pv, nBandIndex, ref origin, wd, (int)ObiItem.obiAll);
            }
            color = 256;
            double txtH = bandtxtheight;
            string format = dbstrForm;
            getBandStyle(pv, styletype, bandName, ref color, ref txtH, ref format);
            bandtxtheight = txtH;
            dbstrForm = format;
        }

        /// <summary>The two ticks of a station (down from the band top, up from its bottom) and its vertical label.</summary>
        private void DrawStationTick(WorldDraw wd, double x, Point3d origin, double height, string layer, int color, string label)
        {
            foreach (Line tick in new[] {
                new Line(new Point3d(x, height + origin.Y, 0), new Point3d(x, height - BandTextOffset + origin.Y, 0)),
                new Line(new Point3d(x, origin.Y, 0), new Point3d(x, BandTextOffset + origin.Y, 0)) })
            {
                tick.Layer = layer;
                tick.ColorIndex = color;
                wd.Geometry.Draw(tick);
            }
            if (label != null)
            {
                MText text = new MText();
                text.ColorIndex = color;
                text.Contents = label;
                text.Location = new Point3d(x, height / 2 + origin.Y, 0);
                text.Rotation = Math.PI / 2;
                text.TextHeight = bandtxtheight;
                text.Attachment = AttachmentPoint.MiddleCenter;
                text.Layer = layer;
                wd.Geometry.Draw(text);
            }
        }

        private void DrawBandLine(WorldDraw wd, Point3d p1, Point3d p2, string layer, int color)
        {
            Line line = new Line(p1, p2);
            line.Layer = layer;
            line.ColorIndex = color;
            wd.Geometry.Draw(line);
        }

        /// <summary>
        /// Bands of the HRDB correction: kind 0 labels the second profile's elevation, kind 1 the first
        /// less the second, kind 2 plots that difference about the middle line. Stations are those of
        /// getAllStation inside the view; values only where both profiles reach.
        /// </summary>
        private void DrawCorrectionBand(IAeccProfileView pv, int nBandIndex, Point3d origin, bool Is2009, WorldDraw wd, int kind)
        {
            BeginBand(pv, nBandIndex, kind == 2 ? "verticalgeometry" : "profiledata", Is2009, wd, ref origin, out double height, out double sta1, out double sta2,
                out string layer, out int color, out IAeccProfile prof1, out IAeccProfile prof2);
            if (prof1 == null || prof2 == null)
            {
                return;
            }
            List<double> stations = new List<double>();
            List<double> newstations = new List<double>();
            List<STAPRO> stapro = new List<STAPRO>();
            getAllStation(pv, prof1, prof2, ref stations, ref newstations, ref stapro);
            if (kind == 2)
            {
                DrawBandLine(wd, new Point3d(origin.X, height / 2 + origin.Y, 0), new Point3d(sta2 - sta1 + origin.X, height / 2 + origin.Y, 0), layer, color);
            }
            Point3d? last = null;
            foreach (STAPRO sp in stapro)
            {
                double sta = sp.oldval;
                if (sta < sta1 || sta > sta2)
                {
                    continue;
                }
                double x = sta - sta1 + origin.X;
                string label = null;
                if (sta >= prof1.StartingStation && sta <= prof1.EndingStation && sta >= prof2.StartingStation && sta <= prof2.EndingStation)
                {
                    double correction = prof1.ElevationAt(sta) - prof2.ElevationAt(sta);
                    if (kind == 0)
                    {
                        label = prof2.ElevationAt(sta).ToString("F3");
                    }
                    else if (kind == 1)
                    {
                        label = string.Format(dbstrForm, correction);
                    }
                    else
                    {
                        Point3d p = new Point3d(x, height / 2 + correction * pv.VerticalScale + origin.Y, 0);
                        if (last.HasValue)
                        {
                            DrawBandLine(wd, last.Value, p, layer, color);
                        }
                        last = p;
                    }
                }
                DrawStationTick(wd, x, origin, height, layer, color, label);
            }
        }

        /// <summary>
        /// The vertical geometry of the band's finished-ground profile (checked in the first slot,
        /// then the second): each grade between PVIs is a line rising or falling across the middle of
        /// the band (level: on the middle line), with its grade in percent above and its length below;
        /// each PVI in view gets a line across the band and its station and elevation (kind 2: as a
        /// station marker). Kind 1 adds, at each PVI with a vertical curve, its length and radius
        /// L / |g2 - g1|, above the middle line over a crest and below it in a sag.
        /// </summary>
        private void DrawVerticalGeometryBand(IAeccProfileView pv, int nBandIndex, Point3d origin, bool Is2009, WorldDraw wd, int kind)
        {
            BeginBand(pv, nBandIndex, "verticalgeometry", Is2009, wd, ref origin, out double height, out double sta1, out double sta2,
                out string layer, out int color, out IAeccProfile prof1, out IAeccProfile prof2);
            IAeccProfile design = prof1 != null && prof1.Type == AeccProfileType.aeccFinishedGround ? prof1
                : prof2 != null && prof2.Type == AeccProfileType.aeccFinishedGround ? prof2 : null;
            if (design == null)
            {
                return;
            }
            IAeccStationEquations eqs = pv.Parent.StationEquations;
            IAeccProfilePVIs pvis = design.PVIs;
            double q = height / 4;
            for (int i = 0; i + 1 < pvis.Count; i++)
            {
                IAeccProfilePVI p0 = pvis.Item(i), p1 = pvis.Item(i + 1);
                double a = Math.Max(p0.Station, sta1), b = Math.Min(p1.Station, sta2);
                if (a >= b)
                {
                    continue;
                }
                double grade = (p1.Elevation - p0.Elevation) / (p1.Station - p0.Station) * 100;
                double ya = grade > 0 ? q : grade < 0 ? 3 * q : 2 * q;
                DrawBandLine(wd, new Point3d(a - sta1 + origin.X, ya + origin.Y, 0), new Point3d(b - sta1 + origin.X, 4 * q - ya + origin.Y, 0), layer, color);
                double xm = (a + b) / 2 - sta1 + origin.X;
                new CMText { LayerName = layer, Color = (ushort)color, Align = 8, TextHeight = bandtxtheight,
                    TextString = string.Format(dbstrForm, grade) + "%", Location = new Point3d(xm, 3 * q + origin.Y, 0) }.Create(wd);
                new CMText { LayerName = layer, Color = (ushort)color, Align = 2, TextHeight = bandtxtheight,
                    TextString = "L=" + string.Format(dbstrForm, p1.Station - p0.Station), Location = new Point3d(xm, q + origin.Y, 0) }.Create(wd);
            }
            for (int i = 0; i < pvis.Count; i++)
            {
                IAeccProfilePVI pvi = pvis.Item(i);
                if (pvi.Station < sta1 || pvi.Station > sta2)
                {
                    continue;
                }
                double x = pvi.Station - sta1 + origin.X;
                string stamajor = string.Empty, staminor = string.Empty;
                sokudenwakeview(getChangedSta(pvi.Station, ref eqs), ref stamajor, ref staminor);
                string elevation = pvi.Elevation.ToString("F3");
                if (kind == 2)
                {
                    CGPCirLine marker = new CGPCirLine { LayerName = layer, Color = (ushort)color, Radius = q / 4, LineLength = 2 * q,
                        TextHeight = bandtxtheight, IsLeftHatch = true, Outpos = new Point3d(x, 2 * q + origin.Y, 0) };
                    marker.ShowTxt.AddRange(new[] { elevation, stamajor, staminor });
                    marker.Create(wd);
                }
                else
                {
                    DrawBandLine(wd, new Point3d(x, origin.Y, 0), new Point3d(x, height + origin.Y, 0), layer, color);
                    new CMText { LayerName = layer, Color = (ushort)color, Align = 8, Angle = 90, TextHeight = bandtxtheight,
                        TextString = stamajor + staminor, Location = new Point3d(x - bandtxtheight * 0.1, 2 * q + origin.Y, 0) }.Create(wd);
                    new CMText { LayerName = layer, Color = (ushort)color, Align = 2, Angle = 90, TextHeight = bandtxtheight,
                        TextString = elevation, Location = new Point3d(x + bandtxtheight * 0.1, 2 * q + origin.Y, 0) }.Create(wd);
                }
                double vcl = kind == 1 && i > 0 && i + 1 < pvis.Count ? VerticalCurveLength(design, pvi.Station) : 0;
                if (vcl > 0)
                {
                    IAeccProfilePVI prev = pvis.Item(i - 1), next = pvis.Item(i + 1);
                    double g1 = (pvi.Elevation - prev.Elevation) / (pvi.Station - prev.Station);
                    double g2 = (next.Elevation - pvi.Elevation) / (next.Station - pvi.Station);
                    Point3d at = new Point3d(x + bandtxtheight * 0.5, 2 * q + origin.Y, 0);
                    new CMText { LayerName = layer, Color = (ushort)color, Align = (byte)(g2 < g1 ? 7 : 1), TextHeight = bandtxtheight, Location = at,
                        TextString = "VCL=" + string.Format(dbstrForm, vcl) + " R=" + string.Format(dbstrForm, vcl / Math.Abs(g2 - g1)) }.Create(wd);
                }
            }
        }

        /// <summary>
        /// Length of the vertical curve at the PVI at the station (0: none). The COM PVI does not tell it:
        /// it is read from the .NET profile paired with the COM one by handle, as GetInterface pairs alignments.
        /// </summary>
        private static double VerticalCurveLength(IAeccProfile profile, double station)
        {
            Database db = HostApplicationServices.WorkingDatabase;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                Profile net = tr.GetObject(db.GetObjectId(false, new Handle(Convert.ToInt64(profile.Handle, 16)), 0), OpenMode.ForRead) as Profile;
                return net?.PVIs.Cast<ProfilePVI>().FirstOrDefault(p => Math.Abs(p.Station - station) < 0.00001)?.VerticalCurve?.Length ?? 0;
            }
        }

        #endregion
    }
}
