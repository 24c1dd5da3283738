/*
 * Copies LandXML unit names onto the ambient settings of the active Civil 3D drawing. Each unit
 * argument that is not null is read through getValue and compared, ignoring case, with one or more
 * fixed names. A match writes the matching unit, and for angles and directions also the display
 * format. Any other value leaves that setting as it was.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.Settings;
using System;

namespace LandXmlInEx.Builder;

public class UnitBuilder : Builder<UnitBuilder>
{
    public void Build(DBProvider provider, Object areaUnit, Object linearUnit, Object volumeUnit, Object temperatureUnit, Object pressureUnit, Object angularUnit, Object directionUnit)
    {
        // Settings are taken from whichever document is active when Build runs.
        var civModel = CivilApplication.ActiveDocument;
        var settingsDrawing = civModel.Settings.DrawingSettings;

        if (areaUnit != null)
        {
            // string.Compare with ignoreCase true returns 0 for text that differs only in case, so
            // "SquareMeter" and "SQUAREMETER" both match.
            if (string.Compare(this.getValue(areaUnit), "squareMeter", true) == 0)
            {
                settingsDrawing.AmbientSettings.Area.Unit.Value = AreaUnitType.SquareMeter;
            }
        }
        if (linearUnit != null)
        {
            if (string.Compare(this.getValue(linearUnit), "meter", true) == 0)
            {
                settingsDrawing.AmbientSettings.Distance.Unit.Value = LinearUnitType.Meter;
            }
        }
        if (volumeUnit != null)
        {
            if (string.Compare(this.getValue(volumeUnit), "cubicMeter", true) == 0)
            {
                settingsDrawing.AmbientSettings.Volume.Unit.Value = VolumeUnitType.CubicMeter;
            }
        }

        //温度単位はサポートされていないとのことで、詳しく情報取得できないため最低限HPAにのみ対応
        if (pressureUnit != null)
        {
            if (String.Compare(this.getValue(pressureUnit), "HPA", true) == 0)
            {
                settingsDrawing.AmbientSettings.Pressure.Unit.Value = PressureUnitType.HPA;
            }
        }

        if (angularUnit != null)
        {
            // The value is read once and then tested against four names in turn; the first match
            // wins.
            string sAngleUnit = this.getValue(angularUnit);
            if (String.Compare(sAngleUnit, "radians", true) == 0)
            {
                settingsDrawing.AmbientSettings.Angle.Unit.Value = AngleUnitType.Radians;
            }
            else if (String.Compare(sAngleUnit, "grads", true) == 0)
            {
                settingsDrawing.AmbientSettings.Angle.Unit.Value = AngleUnitType.Grads;
            }
            else if (String.Compare(sAngleUnit, "decimal degrees", true) == 0)
            {
                // Both decimal-degree names set the same DecimalDegrees unit and differ only in
                // format: Decimal here, Dms in the next branch.
                settingsDrawing.AmbientSettings.Angle.Unit.Value = AngleUnitType.DecimalDegrees;
                settingsDrawing.AmbientSettings.Angle.Format.Value = AngleFormatType.Decimal;
            }
            else if (String.Compare(sAngleUnit, "decimal dd.mm.ss", true) == 0)
            {
                settingsDrawing.AmbientSettings.Angle.Unit.Value = AngleUnitType.DecimalDegrees;
                settingsDrawing.AmbientSettings.Angle.Format.Value = AngleFormatType.Dms;
            }
        }

        // Direction uses the same four names and mappings as the angle block but writes the
        // Direction settings, so the two can end up different.
        if (directionUnit != null)
        {
            string sAngleUnit = this.getValue(directionUnit);
            if (String.Compare(sAngleUnit, "radians", true) == 0)
            {
                settingsDrawing.AmbientSettings.Direction.Unit.Value = AngleUnitType.Radians;
            }
            else if (String.Compare(sAngleUnit, "grads", true) == 0)
            {
                settingsDrawing.AmbientSettings.Direction.Unit.Value = AngleUnitType.Grads;
            }
            else if (String.Compare(sAngleUnit, "decimal degrees", true) == 0)
            {
                settingsDrawing.AmbientSettings.Direction.Unit.Value = AngleUnitType.DecimalDegrees;
                settingsDrawing.AmbientSettings.Direction.Format.Value = AngleFormatType.Decimal;
            }
            else if (String.Compare(sAngleUnit, "decimal dd.mm.ss", true) == 0)
            {
                settingsDrawing.AmbientSettings.Direction.Unit.Value = AngleUnitType.DecimalDegrees;
                settingsDrawing.AmbientSettings.Direction.Format.Value = AngleFormatType.Dms;
            }
        }

    }
}
