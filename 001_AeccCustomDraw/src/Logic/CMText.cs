/*
 * Draws one multiline text label into a WorldDraw context. Create builds a temporary MText from
 * the public fields, converts the angle, wraps the text in a font code, maps the alignment code to
 * an attachment point, then draws and disposes it. The constructor defaults give "TEXT" at height
 * 1.0, centered, unrotated, with color 0.
 */
using System;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;

namespace AeccCustomDraw.Logic
{
    public class CMText
    {
        public byte Align;
        public String TextString;
        public Point3d Location;
        public double Angle;
        public double TextHeight;
        public string LayerName;
        public ushort Color;

        /// <summary>
        /// The doubled braces emit literal braces, so a TextString of "A1" becomes {\fStandard;A1},
        /// an inline font code naming Standard that wraps the whole contents.
        /// </summary>
        public const string fontName = @"{{\fStandard;{0}}}";

        public CMText()
        {
            TextString = "TEXT";
            Angle = 0.0;
            TextHeight = 1.0;
            Align = 5;
            LayerName = "";
            Color = 0; // ByBlock
        }

        ~CMText()
        {
        }

        public void Create(WorldDraw wd)
        {
            MText mText = new MText();
            double ang = 0.0;

            // Angle is in degrees and Rotation is in radians, so 90 becomes PI/2, about 1.5708.
            ang = Angle * System.Math.PI / 180.0;
            mText.Location = Location;
            mText.TextHeight = TextHeight;
            mText.Rotation = ang;
            mText.Contents = string.Format(fontName, TextString);

            // Codes 1 to 9 run row by row from top left to bottom right. Code 0, and any value
            // above 9, falls back to MiddleCenter, the same as the default code 5.
            switch (Align)
            {
                case 1:
                    mText.Attachment = AttachmentPoint.TopLeft;
                    break;
                case 2:
                    mText.Attachment = AttachmentPoint.TopCenter;
                    break;
                case 3:
                    mText.Attachment = AttachmentPoint.TopRight;
                    break;
                case 4:
                    mText.Attachment = AttachmentPoint.MiddleLeft;
                    break;
                case 5:
                    mText.Attachment = AttachmentPoint.MiddleCenter;
                    break;
                case 6:
                    mText.Attachment = AttachmentPoint.MiddleRight;
                    break;
                case 7:
                    mText.Attachment = AttachmentPoint.BottomLeft;
                    break;
                case 8:
                    mText.Attachment = AttachmentPoint.BottomCenter;
                    break;
                case 9:
                    mText.Attachment = AttachmentPoint.BottomRight;
                    break;
                default:
                    mText.Attachment = AttachmentPoint.MiddleCenter;
                    break;
            }                 
            if (!String.IsNullOrEmpty(LayerName))
            {
                mText.Layer = LayerName;
            }
            // Unlike the layer, the color is always assigned, so a Color of 0 is applied as it is.
            mText.ColorIndex = Color;
            wd.Geometry.Draw(mText);
            mText.Dispose();
        }

    }
}
