/*
 * Builds records of an alignment's main points, holding station text and coordinates. EachPoint
 * supplies shared helpers: station formatting with station equations and its inverse, bearing and
 * distance, and angle conversion driven by the active Civil 3D document's settings. MainPointLine
 * fills MainPoint's fields from a line element, taking its start or end by index.
 */
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Settings;
using System;
using System.Windows;

namespace AlignmentCalc
{
    abstract class EachPoint
    {
        protected private string FormatStation(double station, double stationIndexIncrement, StationEquationCollection stationEquationCol)
        {
            // Each equation the station has reached replaces the result with station +
            // StationAhead - RawStationBack; the loop stops at the first equation still ahead, so
            // the last one passed wins.
            double stationIndex = station;
            string equationMark = "";
            foreach (StationEquation eq in stationEquationCol)
            {
                if (station < eq.RawStationBack) { break; }

                stationIndex = station + eq.StationAhead - eq.RawStationBack;

                if (stationIndex < eq.StationBack) { equationMark = "#"; }
            }

            // With increment 1000 and index 1234.5, km is 1 and m is 234.5, printed
            // "1+234.500000"; m is padded to two integer digits, so 5.2 prints "05.200000".
            double km = Math.Floor(stationIndex / stationIndexIncrement);
            double m = Math.Round(stationIndex % stationIndexIncrement, 6);
            return $"{equationMark}{km}+{m:00.000000}";
        }

        /// <summary>
        /// Same layout as above, with no equations applied and no mark.
        /// </summary>
        protected private string FormatStation(double station, double stationIndexIncrement)
        {
            double km = Math.Floor(station / stationIndexIncrement);
            double m = Math.Round(station % stationIndexIncrement, 6);
            return $"{km}+{m:00.000000}";
        }

        /// <summary>
        /// Inverts the unmarked layout: "1+234.500000" with increment 1000 gives 1234.5, parsed
        /// with the current culture.
        /// </summary>
        protected private double DeformatStation(string station, double stationIndexIncrement)
        {
            double km = Convert.ToDouble(station.Split('+')[0]);
            double m = Convert.ToDouble(station.Split('+')[1]);
            return km * stationIndexIncrement + m;
        }

        protected private double CalculateDirection(double startPointX, double startPointY, double endPointX, double endPointY)
        {
            Vector direction = new(endPointX - startPointX, endPointY - startPointY);
            // The bearing is measured clockwise from north. East (1,0) yields 90, and the result
            // is kept within [0,360).
            double result = Math.Atan2(direction.X, direction.Y) * 180 / Math.PI;
            return result < 0 ? result + 360 : result;
        }

        protected private double CalculateLength(double startPointX, double startPointY, double endPointX, double endPointY)
        {
            Vector stretch = new(endPointX - startPointX, endPointY - startPointY);
            return stretch.Length;
        }

        protected private double ConvertAngleUnit(double angle)
        {
            // Both settings are read from the active document on each call.
            CivilDocument civDoc = CivilApplication.ActiveDocument;
            AngleFormatType documentAngleFormatType = civDoc.Settings.DrawingSettings.AmbientSettings.Angle.Format.Value;
            LandXMLAngularUnits landXMLSettingsExportAngleFormatType = civDoc.Settings.LandXMLSettings.Export.Data.AngleDirectionFormat;

            // Radians or Grads in the drawing, and non-DMS export units, only trigger the helper
            // calls; the value is converted only when both settings are DMS.
            if (documentAngleFormatType == AngleFormatType.Radians
                            || documentAngleFormatType == AngleFormatType.Grads)
            {
                _Utils.IO.UrgeImportWithCorrectAngularUnits();
            }

            if (landXMLSettingsExportAngleFormatType == LandXMLAngularUnits.Radians
                || landXMLSettingsExportAngleFormatType == LandXMLAngularUnits.Grads
                || landXMLSettingsExportAngleFormatType == LandXMLAngularUnits.DecimalDegrees)
            {
                _Utils.IO.UrgeExportWithCorrectAngularUnits();
            }

            if (documentAngleFormatType == AngleFormatType.DegreesMinutesSeconds
                            && landXMLSettingsExportAngleFormatType == LandXMLAngularUnits.DegreesMinutesSeconds)
            {
                // The angle is read as packed DDD.MMSS: 30.1530 gives d 30, m 0.15, s 0.003, so 30
                // + 0.25 + 0.008333 = 30.258333 degrees. Rounding before each Floor keeps
                // 3015.2999999 from losing a unit.
                double d = Math.Floor(Math.Round(angle, 6));
                double m = Math.Floor(Math.Round(angle * 100, 6)) * 0.01 - d;
                double s = Math.Floor(Math.Round(angle * 10000, 6)) * 0.0001 - d - m;
                return d + m / 0.6 + s / 0.36;
            }

            return angle;
        }
    }

    abstract class MainPoint : EachPoint
    {
        /// <summary>
        /// station holds formatted text; accumStation holds the raw station before equations.
        /// </summary>
        public string? name;
        public string? station;
        public double accumStation;
        public double pointX;
        public double pointY;
        public double? direction;
        public double? length;
        public double? radiusIn;
        public double? radiusOut;
        public double? aValue;

        /// <summary>
        /// Optional geometry stays null unless a subclass sets it; a line sets only length.
        /// </summary>
        public MainPoint()
        {
            direction = null;
            radiusIn = null;
            radiusOut = null;
            aValue = null;
            length = null;
        }
    }

    class MainPointLine : MainPoint
    {
        /// <summary>
        /// alignLine is dynamic, so its members resolve at runtime. Index 0 gives "BP", -1 gives
        /// "EP", others "KA{spiralIndex-1}-2", e.g. spiralIndex 3 gives "KA2-2".
        /// </summary>
        public MainPointLine(dynamic alignLine, int index, int spiralIndex, double stationIndexIncrement, StationEquationCollection stationEquationCol)
        {
            name = (index == 0) ? "BP"
                        : (index == -1) ? "EP"
                        : $"KA{spiralIndex - 1}-2";

            station = FormatStation((index == -1)
                            ? alignLine.EndStation : alignLine.StartStation,
                            stationIndexIncrement, stationEquationCol);

            accumStation = (index == -1)
                            ? alignLine.EndStation : alignLine.StartStation;
            // pointX takes the point's Y and pointY its X.
            pointX = (index == -1)
                            ? alignLine.EndPoint.Y : alignLine.StartPoint.Y;
            pointY = (index == -1)
                            ? alignLine.EndPoint.X : alignLine.StartPoint.X;

            // The end point's record gets no length.
            if (index != -1)
            {
                length = alignLine.Length;
            }
        }
    }
}
