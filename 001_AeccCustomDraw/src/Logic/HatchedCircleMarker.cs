/*
 * Draws a circular marker through a WorldDraw. The marker is a circle with a solid fill over its
 * right half, left half or whole area, chosen by HatchType. A leader line points out from the rim
 * at 30 degrees, and MText sits midway along it at the same angle. Callers set the public fields,
 * then call Create. Each drawn entity gets Color, and LayerName when that is non-empty.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
namespace AeccCustomDraw.Logic
{
internal class HatchedCircleMarker
{
public double Radius;
public string TextString;
public double LineLength;
public double TextHeight;
/// <summary>
/// 0 fills the right half, 2 the left half and 1 the whole disc; any other value draws only the
/// leader and text.
/// </summary>
public long HatchType;
public string LayerName;
/// <summary>
/// Centre of the circle and origin of every computed point.
/// </summary>
public Point3d Outpos;
/// <summary>
/// AutoCAD colour index; the default 256 is ByLayer.
/// </summary>
public ushort Color;
public BlockTableRecord BlockTableRecord;
public HatchedCircleMarker()
{
	this.TextString = string.Empty;
	this.Radius = 0.0;
	this.TextHeight = 1.0;
	this.LineLength = 0.0;
	this.HatchType = 0L;
	this.LayerName = "";
	this.Color = 256;
}
~HatchedCircleMarker()
{
}
public void Create(WorldDraw wd)
{
	Vector3d _vector3d = new Vector3d(0.0, 0.0, 1.0);
	Arc arc = null;
	MText _mtext = new MText();
	Line _line = new Line();
	Line _line2 = new Line();
	Circle _circle = new Circle(Outpos, _vector3d, Radius);
	Point3d textLocation;
	_mtext.TextHeight = TextHeight;
	_mtext.Width = 0.0;
	// Same 30 degrees (pi/6) as the leader, and with BottomCenter attachment the text stands on
	// the leader, centred on its midpoint.
	_mtext.Rotation = 0.5235987755982988;
	_mtext.Attachment = AttachmentPoint.BottomCenter;
	// With Outpos at the origin, Radius 2 and LineLength 4, the text point is 4·(cos30°, sin30°) ≈
	// (3.46, 2.00).
	double x1 = Outpos.X + (Radius + LineLength / 2.0) * Math.Cos(0.5235987755982988);
	double y1 = Outpos.Y + (Radius + LineLength / 2.0) * Math.Sin(0.5235987755982988);
	double z1 = Outpos.Z;
	textLocation = new Point3d(x1, y1, z1);
	_mtext.Location = textLocation;
	_mtext.Contents = TextString;
	// The leader runs from the rim out to Radius + LineLength; with the same numbers, from about
	// (1.73, 1.00) to (5.20, 3.00).
	x1 = Outpos.X + Radius * Math.Cos(0.5235987755982988);
	y1 = Outpos.Y + Radius * Math.Sin(0.5235987755982988);
	z1 = Outpos.Z;
	double x2 = Outpos.X + (Radius + LineLength) * Math.Cos(0.5235987755982988);
	double y2 = Outpos.Y + (Radius + LineLength) * Math.Sin(0.5235987755982988);
	double z2 = Outpos.Z;
	_line = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
	// Vertical diameter that closes the half fill; z1 and z2 still hold Outpos.Z from the leader.
	x1 = Outpos.X;
	y1 = Outpos.Y - Radius;
	x2 = Outpos.X;
	y2 = Outpos.Y + Radius;
	_line2 = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
	// Angles are radians counter-clockwise: 90° to 270° sweeps the left half, and 270° to 450° the
	// right. The arc stays null for other types, so it is only touched inside the check below.
	if (HatchType == 2L)
	{
		arc = new Arc(new Point3d(Outpos.X, Outpos.Y, Outpos.Z), Radius, 1.5707963267948966, 4.71238898038469);
	}
	else if (HatchType == 0L)
	{
		arc = new Arc(new Point3d(Outpos.X, Outpos.Y, Outpos.Z), Radius, 4.71238898038469, 7.853981633974483);
	}
	if (HatchType == 0L || HatchType == 2L)
	{
		if (!string.IsNullOrEmpty(LayerName))
		{
			_line2.Layer = LayerName;
			arc.Layer = LayerName;
		}
		_line2.ColorIndex = Color;
		arc.ColorIndex = Color;
		wd.Geometry.Draw(_line2);
		wd.Geometry.Draw(arc);
		{
			// The marker is drawn only, so nothing is added to a database: the loop is the half
			// circle itself, a half turn counter-clockwise (bulge 1) from the arc's start to its end,
			// then back along the diameter.
			Point2dCollection vertices = new Point2dCollection(new Point2d[] { new Point2d(arc.StartPoint.X, arc.StartPoint.Y), new Point2d(arc.EndPoint.X, arc.EndPoint.Y) });
			Hatch _hatch = new Hatch();
			_hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID");
			_hatch.SetDatabaseDefaults();
			_hatch.AppendLoop(HatchLoopTypes.Polyline, vertices, new DoubleCollection(new double[] { 1.0, 0.0 }));
			_hatch.PatternScale = 1.0;
			_hatch.PatternAngle = 0.0;
			_hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID");
			_hatch.EvaluateHatch(false);
			if (!string.IsNullOrEmpty(LayerName))
			{
				_hatch.Layer = LayerName;
				_circle.Layer = LayerName;
			}
			_hatch.ColorIndex = Color;
			_circle.ColorIndex = Color;
			wd.Geometry.Draw(_hatch);
			wd.Geometry.Draw(_circle);
		}
	}
	else if (HatchType == 1L)
	{
		if (!string.IsNullOrEmpty(LayerName))
		{
			_circle.Layer = LayerName;
		}
		_circle.ColorIndex = Color;
		wd.Geometry.Draw(_circle);
		// The full-circle loop is two half turns counter-clockwise (bulge 1), from the right end of
		// the horizontal diameter to the left end and back; nothing is added to a database.
		Point2dCollection vertices = new Point2dCollection(new Point2d[] { new Point2d(Outpos.X + Radius, Outpos.Y), new Point2d(Outpos.X - Radius, Outpos.Y) });
		Hatch _hatch = new Hatch();
		_hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID");
		_hatch.SetDatabaseDefaults();
		_hatch.AppendLoop(HatchLoopTypes.Polyline, vertices, new DoubleCollection(new double[] { 1.0, 1.0 }));
		_hatch.PatternScale = 1.0;
		_hatch.PatternAngle = 0.0;
		_hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID");
		_hatch.EvaluateHatch(false);
		if (!string.IsNullOrEmpty(LayerName))
		{
			_hatch.Layer = LayerName;
		}
		_hatch.ColorIndex = Color;
		wd.Geometry.Draw(_hatch);
	}
	// Text and leader are drawn for every HatchType, after any circle and fill.
	if (!string.IsNullOrEmpty(LayerName))
	{
		_mtext.Layer = LayerName;
		_line.Layer = LayerName;
	}
	_mtext.ColorIndex = Color;
	_line.ColorIndex = Color;
	wd.Geometry.Draw(_mtext);
	wd.Geometry.Draw(_line);
}
}
}
