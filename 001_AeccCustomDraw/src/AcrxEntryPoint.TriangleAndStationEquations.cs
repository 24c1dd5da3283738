/*
 * Draws scale-triangle annotations into model space, converts stations between raw and equation
 * values using Civil 3D station equations, formats station text, detects the four 2009
 * profile-curve label styles, and computes band title-box corners. These helpers share class state
 * held outside this part: dimscale, majorval, staview, stapre, offsetval and bandstype, plus the
 * processscale and processunits conversions. getBackSta1, getBackSta and getAheadSta map stations
 * in opposite directions over the same equation list. GetTitleBox depends on getBandCommonStyle to
 * fill the band title style before it reads offsets from it. drawtriangle writes entities straight
 * into the active drawing's database through its own transaction.
 */
using System;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AECC.Interop.Land;

using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.Interop.Common;

namespace AeccCustomDraw
{
    public partial class AcrxEntryPoint : DrawableOverrule
    {
        /// <summary>
        /// Builds a right triangle of three Lines, with its right angle at rightpos and its legs
        /// running left and up, and appends it to model space with its text labels. The horizontal
        /// leg is labelled with the drawing scale and the vertical leg with the vertical scale.
        /// flag 0 and flag 1 draw triangles of different proportions. Any other flag draws nothing.
        /// </summary>
        private void drawtriangle(Point3d rightpos,double vectscale,int flag,double txtheight,int axiscolor,string axislayer)
        {
            Point3d pos;
            Point3d vert1, vert2, vert3;
            
            Database pDb = Application.DocumentManager.MdiActiveDocument.Database;
            // The transaction is disposed in the finally block and is committed only if no
            // exception occurs first. Disposing an uncommitted AutoCAD transaction aborts it, so a
            // failure part-way through leaves none of the new entities in the drawing.
            Transaction pTrans = pDb.TransactionManager.StartTransaction();
            try
            {
                // flag 0: the horizontal leg is processscale(20) long and the vertical leg is
                // processscale(30), giving a triangle taller than it is wide.
                if (flag == 0)
                {
                    double len, hei;
                    
                    len = processscale(20);
                    hei = processscale(30);
                    pos = rightpos;
                    
                    vert2 = new Point3d(pos.X, pos.Y + hei, pos.Z);
                    
                    vert3 = new Point3d(pos.X - len, pos.Y, pos.Z);
                   
                    Line pLine1 = new Line(pos, vert2);
                    Line pLine2 = new Line(vert2, vert3);
                    Line pLine3 = new Line(vert3, pos);

                    pLine1.ColorIndex = axiscolor;
                    pLine2.ColorIndex = axiscolor;
                    pLine3.ColorIndex = axiscolor;
                    pLine1.Layer = axislayer;
                    pLine2.Layer = axislayer;
                    pLine3.Layer = axislayer;

                    // Model space is opened for write through the block table. Each new entity
                    // must be both appended to the record and registered with the transaction.
                    // Without the second step it would not be committed with the drawing.
                    ObjectId ID = pDb.BlockTableId;
                    using (BlockTable pBT = (BlockTable)pTrans.GetObject(ID, OpenMode.ForRead))
                    {
                        ID = pBT[BlockTableRecord.ModelSpace];
                        using (BlockTableRecord pBTR = (BlockTableRecord)pTrans.GetObject(ID, OpenMode.ForWrite))
                        {
                            pBTR.AppendEntity(pLine1);
                            pBTR.AppendEntity(pLine2);
                            pBTR.AppendEntity(pLine3);
                            
                            pTrans.AddNewlyCreatedDBObject(pLine1, true);
                            pTrans.AddNewlyCreatedDBObject(pLine2, true);
                            pTrans.AddNewlyCreatedDBObject(pLine3, true);
                            

                            // The doubled braces are literal braces for string.Format. The result
                            // is an MText group with a font override, for example
                            // {\fStandard;1:1000}.
                            string txtfmt = @"{{\fStandard;{0}}}";
                            string strtxt;
                            // The horizontal label is 1 to dimscale*1000. For example, a dimscale
                            // of 1 gives "1:1000".
                            strtxt = string.Format("{0}", dimscale * 1000);
                            string dimtext;
                            
                            dimtext = string.Format("1:{0}", strtxt);

                            
                            // The vertical label divides by vectscale. For example, a dimscale of
                            // 1 with a vectscale of 10 gives "1:100", so the vertical exaggeration
                            // shows as a smaller ratio.
                            strtxt = string.Format("{0}", dimscale * 1000 / vectscale);
                            string vecttext;
                            vecttext = string.Format("1:{0}", strtxt);
                            MText mt1 = new MText();

                            // Centred under the horizontal leg, a tenth of txtheight below it. The
                            // TopCenter attachment makes the text hang downward from this point,
                            // clear of the line.
                            mt1.Location = new Point3d((pos.X + vert3.X) / 2, pos.Y - txtheight * 0.1, pos.Z);
                            mt1.TextHeight = processscale(txtheight);

                            mt1.Rotation = 0;

                            mt1.Contents = string.Format(txtfmt, dimtext);
                            mt1.Attachment = AttachmentPoint.TopCenter;
                            mt1.Layer = axislayer;
                            mt1.ColorIndex = (ushort)axiscolor;

                            
                            MText mt2 = new MText();

                            // Placed beside the vertical leg at mid-height, a tenth of txtheight
                            // to the right. The rotation of pi/2 makes it read from bottom to top
                            // along the leg.
                            mt2.Location = new Point3d(pos.X + txtheight * 0.1, (pos.Y + vert2.Y) / 2, pos.Z);
                            mt2.TextHeight = processscale(txtheight);

                            mt2.Rotation = Math.PI/2.0;

                            mt2.Contents = string.Format(txtfmt, vecttext);
                            mt2.Attachment = AttachmentPoint.TopCenter;
                            mt2.Layer = axislayer;
                            mt2.ColorIndex = (ushort)axiscolor;

                           
                            pBTR.AppendEntity(mt1);
                            pBTR.AppendEntity(mt2);
                            
                            pTrans.AddNewlyCreatedDBObject(mt1, true);
                            pTrans.AddNewlyCreatedDBObject(mt2, true);
                            
                        }

                    }

                }
                else if (flag == 1)
                {
                    // flag 1: the vertical leg is processscale(15) and the horizontal leg
                    // processscale(20). The two scale labels are placed as in flag 0, and a third
                    // "S" label is added.
                    double len1, len2;
                 
                    len1 = processscale(15);
                    len2 = processscale(20);
                    pos = new Point3d(rightpos.X, rightpos.Y, rightpos.Z);
                    
                    vert2 = new Point3d(pos.X, pos.Y + len1, pos.Z);
                    
                    vert3 = new Point3d(pos.X - len2, pos.Y, pos.Z);

                    Line pLine1 = new Line(pos, vert2);
                    Line pLine2 = new Line(vert2, vert3);
                    Line pLine3 = new Line(vert3, pos);

                    pLine1.ColorIndex = axiscolor;
                    pLine2.ColorIndex = axiscolor;
                    pLine3.ColorIndex = axiscolor;
                    pLine1.Layer = axislayer;
                    pLine2.Layer = axislayer;
                    pLine3.Layer = axislayer;

                    ObjectId ID = pDb.BlockTableId;
                    using (BlockTable pBT = (BlockTable)pTrans.GetObject(ID, OpenMode.ForRead))
                    {
                        ID = pBT[BlockTableRecord.ModelSpace];
                        using (BlockTableRecord pBTR = (BlockTableRecord)pTrans.GetObject(ID, OpenMode.ForWrite))
                        {
                            pBTR.AppendEntity(pLine1);
                            pBTR.AppendEntity(pLine2);
                            pBTR.AppendEntity(pLine3);
                            
                            pTrans.AddNewlyCreatedDBObject(pLine1, true);
                            pTrans.AddNewlyCreatedDBObject(pLine2, true);
                            pTrans.AddNewlyCreatedDBObject(pLine3, true);

                            string txtfmt = @"{{\fStandard;{0}}}";
                            string strtxt;
                            strtxt = string.Format("{0}", dimscale * 1000);
                            string dimtext;
                            
                            dimtext = string.Format("1:{0}", strtxt);

                            
                            strtxt = string.Format("{0}", dimscale * 1000 / vectscale);
                            string vecttext;
                            vecttext = string.Format("1:{0}", strtxt);


                            
                            MText mtx1 = new MText();

                            mtx1.Location = new Point3d((pos.X + vert3.X) / 2, pos.Y - txtheight*0.1, pos.Z);
                            mtx1.TextHeight = processscale(txtheight);

                            mtx1.Rotation = 0;

                            mtx1.Contents = string.Format(txtfmt, dimtext);
                            mtx1.Attachment = AttachmentPoint.TopCenter;
                            mtx1.Layer = axislayer;
                            mtx1.ColorIndex = (ushort)axiscolor;

                            
                            MText mtx2 = new MText();

                            mtx2.Location = new Point3d(pos.X + txtheight * 0.1, (pos.Y + vert2.Y) / 2, pos.Z);
                            mtx2.TextHeight = processscale(txtheight);

                            mtx2.Rotation = Math.PI/2.0;

                            mtx2.Contents = string.Format(txtfmt, vecttext);
                            mtx2.Attachment = AttachmentPoint.TopCenter;
                            mtx2.Layer = axislayer;
                            mtx2.ColorIndex = (ushort)axiscolor;

                           

                            pBTR.AppendEntity(mtx1);
                            pBTR.AppendEntity(mtx2);
                            
                            pTrans.AddNewlyCreatedDBObject(mtx1, true);
                            pTrans.AddNewlyCreatedDBObject(mtx2, true);


                            MText mtx3 = new MText();

                            // The "S" sits at the midpoint of the hypotenuse, shifted left and up
                            // by a tenth of txtheight. The BottomRight attachment puts the text
                            // above and to the left of that point, on the outer side of the
                            // sloping edge.
                            mtx3.Location = new Point3d((vert2.X + vert3.X) / 2 - txtheight * 0.1, (vert2.Y + vert3.Y) / 2 + txtheight * 0.1, vert2.Z);
                            mtx3.TextHeight = processscale(txtheight);

                            mtx3.Rotation = 0;

                            mtx3.Contents = string.Format(txtfmt, "S");
                            mtx3.Attachment = AttachmentPoint.BottomRight;
                            mtx3.Layer = axislayer;
                            mtx3.ColorIndex = (ushort)axiscolor;

                            
                            pBTR.AppendEntity(mtx3);
                            pTrans.AddNewlyCreatedDBObject(mtx3, true);
                            
                        }

                    }


                }
                

                // Reached for every flag value. When flag is neither 0 nor 1, an empty transaction
                // is committed.
                pTrans.Commit();

            }
            finally
            {
                if (pTrans != null)
                {
                    pTrans.Dispose();
                }
            }
        }




        /// <summary>
        /// Converts an equation (displayed) station back to a raw station. When isflg is true it
        /// returns sta untouched, which skips all equation handling. Otherwise it behaves like the
        /// two-argument getBackSta1.
        /// </summary>
        private double getBackSta1(double sta, ref IAeccStationEquations gStaes, bool isflg)
        {
            if (isflg) return sta;

            if (gStaes != null)
            {
                int count = 0;
                int i = 0;

                // With no equations, or a null collection, raw and displayed stations coincide, so
                // sta is returned as is.
                count = gStaes.Count;
                if (count == 0)
                {
                    return sta;
                }

                // Equations are checked in collection order, and the first range that contains sta
                // wins. Range ends are inclusive, so a station on a shared boundary resolves to
                // the earlier equation.
                for (i = 0; i < count; i++)
                {
                    AeccStationEquation stae = gStaes.Item(i);
                    AeccStationEquationType type = stae.Type;

                    double sAhead = 0, sBack = 0, sRawBack = 0;
                    sAhead = stae.StationAhead;
                    sBack = stae.StationBack;
                    sRawBack = stae.RawStationBack;

                    // A station below the first equation's raw back station lies before any
                    // equation takes effect and is returned unchanged. For example, with a raw
                    // back station of 100, sta 90 returns 90.
                    if (i == 0 && sta < sRawBack)
                    {
                        return sta;
                    }

                    // For every equation but the last, the range runs from this equation's
                    // StationAhead to the next equation's StationBack.
                    if (i < count - 1)
                    {
                        double sAhead_next = 0;
                        sAhead_next = gStaes.Item(i + 1).StationBack;
                        

                        if (type == AeccStationEquationType.aeccStationEquationAhead)
                        {
                            // On an increasing equation the offset past StationAhead is added to
                            // the raw back station. For example, with RawStationBack 100 and
                            // StationAhead 150, sta 170 gives 100 + 170 - 150 = 120.
                            if (sta >= sAhead && sta <= sAhead_next)
                            {
                                return (sRawBack + sta - sAhead);
                            }
                        }
                        else
                        {
                            // On a decreasing equation the displayed stations run downward, so the
                            // range is reversed and the offset is StationAhead minus sta. For
                            // example, with RawStationBack 100 and StationAhead 150, sta 130 gives
                            // 120.
                            if (sta <= sAhead && sta >= sAhead_next)
                            {
                                return (sRawBack + sAhead - sta);
                            }
                        }
                    }
                    else
                    {
                        // The last equation has no following equation, so its range is open-ended
                        // in the direction of the equation type.
                        if (type == AeccStationEquationType.aeccStationEquationAhead)
                        {
                            if (sta >= sAhead)
                            {
                                return (sRawBack + sta - sAhead);
                            }
                        }
                        else
                        {
                            if (sta <= sAhead)
                            {
                                return (sRawBack + sAhead - sta);
                            }
                        }
                    }
                }

                // A station that falls in no range, such as one in a gap between ranges, is
                // returned unchanged.
                return sta;
            }
            else
            {
                return sta;
            }
        }


        /// <summary>
        /// Same station-to-raw conversion as the flagged overload, without the bypass flag. It
        /// includes the early return for stations before the first equation.
        /// </summary>
        private double getBackSta1(double sta, ref IAeccStationEquations gStaes)
        {
            if (gStaes != null)
            {
                int count = 0;
                int i = 0;

                count = gStaes.Count;
                if (count == 0)
                {
                    return sta;
                }

                for (i = 0; i < count; i++)
                {
                    AeccStationEquation stae = gStaes.Item(i);
                    AeccStationEquationType type = stae.Type;

                    double sAhead = 0, sBack = 0, sRawBack = 0;
                    sAhead = stae.StationAhead;
                    sBack = stae.StationBack;
                    sRawBack = stae.RawStationBack;

                    if (i == 0 && sta < sRawBack)
                    {
                        return sta;
                    }

                    if (i < count - 1)
                    {
                        double sAhead_next = 0;
                        sAhead_next = gStaes.Item(i + 1).StationBack;
                        

                        if (type == AeccStationEquationType.aeccStationEquationAhead)
                        {
                            if (sta >= sAhead && sta <= sAhead_next)
                            {
                                return (sRawBack + sta - sAhead);
                            }
                        }
                        else
                        {
                            if (sta <= sAhead && sta >= sAhead_next)
                            {
                                return (sRawBack + sAhead - sta);
                            }
                        }
                    }
                    else
                    {
                        if (type == AeccStationEquationType.aeccStationEquationAhead)
                        {
                            if (sta >= sAhead)
                            {
                                return (sRawBack + sta - sAhead);
                            }
                        }
                        else
                        {
                            if (sta <= sAhead)
                            {
                                return (sRawBack + sAhead - sta);
                            }
                        }
                    }
                }

                return sta;
            }
            else
            {
                return sta;
            }

        }



        /// <summary>
        /// Same conversion as getBackSta1 but without the check against the first raw back station,
        /// so a low station can still match an equation. For example, take one increasing equation
        /// with RawStationBack 100 and StationAhead 50. For sta 70, getBackSta1 returns 70, but
        /// here 70 &gt;= 50 gives 100 + 70 - 50 = 120.
        /// </summary>
        private double getBackSta(double sta, ref IAeccStationEquations gStaes)
        {
            if (gStaes != null)
            {
                int count = 0;
                int i = 0;

                count = gStaes.Count;
                if (count == 0)
                {
                    return sta;
                }

                for (i = 0; i < count; i++)
                {
                    AeccStationEquation stae = gStaes.Item(i);
                    AeccStationEquationType type = stae.Type;

                    double sAhead = 0, sBack = 0, sRawBack = 0;
                    sAhead = stae.StationAhead;
                    sBack = stae.StationBack;
                    sRawBack = stae.RawStationBack;

                    if (i < count - 1)
                    {
                        double sAhead_next = 0;
                        sAhead_next = gStaes.Item(i + 1).StationBack;
                        

                        if (type == AeccStationEquationType.aeccStationEquationAhead)
                        {
                            if (sta >= sAhead && sta <= sAhead_next)
                            {
                                return (sRawBack + sta - sAhead);
                            }
                        }
                        else
                        {
                            if (sta <= sAhead && sta >= sAhead_next)
                            {
                                return (sRawBack + sAhead - sta);
                            }
                        }
                    }
                    else
                    {
                        if (type == AeccStationEquationType.aeccStationEquationAhead)
                        {
                            if (sta >= sAhead)
                            {
                                return (sRawBack + sta - sAhead);
                            }
                        }
                        else
                        {
                            if (sta <= sAhead)
                            {
                                return (sRawBack + sAhead - sta);
                            }
                        }
                    }
                }

                return sta;
            }
            else
            {
                return sta;
            }

        }



        /// <summary>
        /// getBackSta with a bypass flag: a true isflg returns sta untouched. Otherwise it matches
        /// the two-argument getBackSta, including the absence of the first-equation check.
        /// </summary>
        private double getBackSta(double sta, ref IAeccStationEquations gStaes, bool isflg)
        {
            if (isflg) return sta;

            if (gStaes != null)
            {
                int count = 0;
                int i = 0;

                count = gStaes.Count;
                if (count == 0)
                {
                    return sta;
                }

                for (i = 0; i < count; i++)
                {
                    AeccStationEquation stae = gStaes.Item(i);
                    AeccStationEquationType type = stae.Type;

                    double sAhead = 0, sBack = 0, sRawBack = 0;
                    sAhead = stae.StationAhead;
                    sBack = stae.StationBack;
                    sRawBack = stae.RawStationBack;

                    if (i < count - 1)
                    {
                        double sAhead_next = 0;
                        sAhead_next = gStaes.Item(i + 1).StationBack;
                        

                        if (type == AeccStationEquationType.aeccStationEquationAhead)
                        {
                            if (sta >= sAhead && sta <= sAhead_next)
                            {
                                return (sRawBack + sta - sAhead);
                            }
                        }
                        else
                        {
                            if (sta <= sAhead && sta >= sAhead_next)
                            {
                                return (sRawBack + sAhead - sta);
                            }
                        }
                    }
                    else
                    {
                        if (type == AeccStationEquationType.aeccStationEquationAhead)
                        {
                            if (sta >= sAhead)
                            {
                                return (sRawBack + sta - sAhead);
                            }
                        }
                        else
                        {
                            if (sta <= sAhead)
                            {
                                return (sRawBack + sAhead - sta);
                            }
                        }
                    }
                }

                return sta;
            }
            else
            {
                return sta;
            }

        }

        /// <summary>
        /// Reports whether either the crest or the sag curve label set of the profile override uses
        /// one of the 2009 curve label styles.
        /// </summary>
        private bool IsCustomDraw_LabelSet(IAeccProfileOverride pProfileOver)
        {
            bool ret = false;

            AeccProfileLabelSet pSet = pProfileOver.LabelSet;
            IAeccLabelSet pSetCrest = pSet.CrestCurvesLabelSet;
            IAeccLabelSet pSetSag = pSet.SagCurvesLabelSet;

            bool retC, retS;

            // Both sets are always examined. The results are combined afterwards, so a true result
            // from the crest set does not skip the sag check.
            retC = IsCustomDraw_ProfileLabelSet(pSetCrest);
            retS = IsCustomDraw_ProfileLabelSet(pSetSag);

            ret = retC || retS;

            return ret;
        }

        /// <summary>
        /// Scans the label set in order and returns true at the first label whose style name
        /// matches one of four 2009 curve style names. An empty set returns false.
        /// </summary>
        private bool IsCustomDraw_ProfileLabelSet(IAeccLabelSet pLabelSet)
        {
            int labelcount = 0;

            labelcount = pLabelSet.Count;
            for (int i = 0; i < labelcount; i++)
            {
                AeccLabelStyle pLabelStyle = pLabelSet.Item(i).Style;
                string pLabelStyleName = string.Empty;

                pLabelStyleName = pLabelStyle.Name;
                // The name is upper-cased before comparison, so lower-case Latin letters in a
                // style name still match the upper-case prefixes. CompareTo returns 0 only for an
                // equal string.
                if (pLabelStyleName.ToUpper().CompareTo("JH_2009縦断曲線ラベル") == 0 ||
                    pLabelStyleName.ToUpper().CompareTo("NEXCO_2009縦断曲線ラベル") == 0 ||
                    pLabelStyleName.ToUpper().CompareTo("MLIT_2009縦断曲線ラベル") == 0 ||
                    pLabelStyleName.ToUpper().CompareTo("HRDB_2009縦断曲線ラベル") == 0)
                {
                    //２００９カーブの場合はカスタム側で対応
                    return true;
                }
            }

            return false;
        }


        /// <summary>
        /// Formats a station as text. When staview is 0 it uses a major-count-plus-remainder form
        /// prefixed with stapre. When staview is 1 it uses a plain four-decimal number. Any other
        /// staview gives an empty string.
        /// </summary>
        private string sokudenview(double sta)
        {
            string retstr = string.Empty;

            int i = 0;
            double mod1, mod2;
            
            // Counts how many whole majorval steps fit in the absolute station: on exit, i - 1 is
            // that count. The loop ends only when majorval is positive. The 1E-05 tolerance lets a
            // value just under an exact multiple count as reaching it. For example, with majorval
            // 100, 1199.999999 counts 12 steps, not 11.
            for (i = 0; i * majorval <= Math.Abs(sta) + 1E-05; i++)
            {
                mod1 = Math.Abs(sta);
                mod2 = i * majorval;
                double fal = Math.Abs(mod1 - mod2);
            }

            if (staview == 0)
            {
                if (sta > 0)
                {
                    // For example, with majorval 100 and sta 1234.5, the loop exits at i = 13. The
                    // text is stapre + "12+34.500".
                    retstr = string.Format("{0}+{1:0.000}", i - 1, sta - (i - 1) * majorval);
                    return stapre + retstr;
                }
                else if (sta == 0)
                {
                    // Zero returns a fixed string without the stapre prefix and without the
                    // three-decimal remainder.
                    return "0+00";
                }
                else
                {
                    // A negative station is formatted from its absolute value. For example, sta
                    // -250 with majorval 100 gives stapre + "2+50.000".
                    retstr = string.Format("{0}+{1:0.000}", i - 1, Math.Abs(Math.Abs(sta) - (i - 1) * majorval));
                    return stapre + retstr;
                }
            }
            else if (staview == 1)
            {
                // Raw numeric form with four decimals. stapre is not added here.
                retstr = string.Format("{0:0.0000}", sta);
                return retstr;
            }

            return retstr;
        }

        /// <summary>
        /// Converts a raw station to an equation (displayed) station, the opposite direction to
        /// getBackSta. The ranges are taken between consecutive raw back stations. A null or empty
        /// collection returns sta unchanged.
        /// </summary>
        private double getAheadSta(double sta, ref IAeccStationEquations gStaes)
        {
            if (gStaes != null)
            {
                int count = 0;
                int i = 0;

                count = gStaes.Count;
                if (count == 0)
                {
                    return sta;
                }

                for (i = 0; i < count; i++)
                {
                    AeccStationEquation stae = gStaes.Item(i);
                    AeccStationEquationType type = stae.Type;

                    double sAhead = 0, sBack = 0, sRawBack = 0;
                    sAhead = stae.StationAhead;
                    sBack = stae.StationBack;
                    sRawBack = stae.RawStationBack;

                    if (i < count-1)
                    {
                        double sRawBack_next = 0;
                        sRawBack_next = gStaes.Item(i + 1).RawStationBack;


                        if (type == AeccStationEquationType.aeccStationEquationAhead)
                        {
                            // For example, with RawStationBack 100 and StationAhead 150, raw 120
                            // gives 150 + 120 - 100 = 170. That is the station getBackSta1 maps
                            // back to 120.
                            if (sta >= sRawBack && sta <= sRawBack_next)
                            {
                                return (sAhead + sta - sRawBack);
                            }
                        }
                        else
                        {
                            // On a decreasing equation the displayed station falls as raw station
                            // rises. For example, with RawStationBack 100 and StationAhead 150,
                            // raw 120 gives 130.
                            if (sta >= sRawBack && sta <= sRawBack_next)
                            {
                                return (sAhead + sRawBack - sta);
                            }
                        }
                    }
                    else
                    {
                        // The last equation covers every raw station from its raw back station
                        // onward.
                        if (type == AeccStationEquationType.aeccStationEquationAhead)
                        {
                            if (sta >= sRawBack)
                            {
                                return (sAhead + sta - sRawBack);
                            }
                        }
                        else
                        {
                            if (sta >= sRawBack)
                            {
                                return (sAhead + sRawBack - sta);
                            }
                        }
                    }
                }

                // Raw stations before the first raw back station match no range and come back
                // unchanged.
                return sta;
            }
            else
            {
                return sta;
            }

        }

        /// <summary>
        /// Fills the ref arguments from the band at nBandIndex in the profile view's band set.
        /// These are the border, title box and title text display styles, the title style, the
        /// profiles and the title text. An out-of-range index returns at once and leaves every ref
        /// argument as the caller passed it.
        /// </summary>
        void getBandCommonStyle(IAeccProfileView profileView,
    int nBandIndex,
    ref IAeccDisplayStyle pBorderDisplayStyle,
    ref IAeccDisplayStyle pTitleBoxDisplayStyle,
    ref IAeccDisplayStyle pTitleBoxTextDisplayStyle,
    ref IAeccBandTitleStyle pBandTitleStyle,
    ref string titletxt, ref IAeccProfile pProfile1, ref IAeccProfile pProfile2)
        {
            IAeccProfileViewBandSet pBandSet = profileView.BandSet;
            int count = 0;

            count = pBandSet.Count;
            if (nBandIndex >= count || nBandIndex < 0)
            {
                return;
            }

            IAeccProfileViewBandSetItem pBand = pBandSet.Item(nBandIndex);
            IAeccBandStyle pBandStyle = pBand.BandStyle;

            // The four style references are assigned before any step that can exit early. A caller
            // therefore always gets them back for a valid index, even if a later step returns.
            pBorderDisplayStyle = pBandStyle.BorderDisplayStyle2d;
            pTitleBoxDisplayStyle = pBandStyle.TitleBoxDisplayStyle2d;
            pTitleBoxTextDisplayStyle = pBandStyle.TitleBoxTextDisplayStyle2d;
            pBandTitleStyle = pBandStyle.TitleStyle;

            // If reading Profile1 throws, the method returns here. Profile2 and titletxt then keep
            // their incoming values.
            try
            {
                pProfile1 = pBand.Profile1;

            }
            catch (Exception)
            {
                return;
            }

            // Profile2 is read only when the shared bandstype field is not the plain profile band
            // type. Otherwise pProfile2 keeps its incoming value.
            if (bandstype != AeccBandStyleType.aeccBandProfile)
            {
                pProfile2 = pBand.Profile2;


            }

            string title = string.Empty;
            title = pBandTitleStyle.Text;
            titletxt = title;

        }

        /// <summary>
        /// Computes the four corners of a band's title box to the left of xPt and returns its
        /// centre. pt1 is bottom-left, pt2 bottom-right, pt3 top-right and pt4 top-left. wd is not
        /// used. nBandIndex must be in range, because pBandTitleStyle is set only by a successful
        /// getBandCommonStyle call and is read below.
        /// </summary>
        Point3d GetTitleBox(IAeccProfileView pProfileView, int nBandIndex, ref Point3d xPt, bool Is2009,
            ref Point3d pt1,
            ref Point3d pt2,
            ref Point3d pt3,
            ref Point3d pt4, WorldDraw wd)
        {
            string titleTxt = string.Empty;
            IAeccDisplayStyle pBorderDisplayStyle = null, pTitleBoxDisplayStyle = null, pTitleBoxTextDisplayStyle = null;
            IAeccBandTitleStyle pBandTitleStyle = null;
            IAeccProfile pProfile1 = null, pProfile2 = null;

            getBandCommonStyle(pProfileView,
                nBandIndex,
                ref pBorderDisplayStyle,
                ref pTitleBoxDisplayStyle,
                ref pTitleBoxTextDisplayStyle,
                ref pBandTitleStyle,
                ref titleTxt, ref pProfile1, ref pProfile2);

            // The band is fetched again here to read its style height. The height is passed
            // through processunits and becomes the box height.
            AeccProfileViewBandSetItem gBand = pProfileView.BandSet.Item(nBandIndex);
            double dBandHeight = 0;

            dBandHeight = gBand.BandStyle.Height;

            double dBHd = processunits(dBandHeight);

            double dOffset = 0, dTBWd = 0;

            dOffset = pBandTitleStyle.OffsetFromBand;
            dTBWd = pBandTitleStyle.TextBoxWidth;

            // For 2009 layouts the shared offsetval field is set to 0 and not restored, so the
            // field keeps 0 after this call returns.
            if (Is2009)
            {
                offsetval = 0;
            }

            // The box ends OffsetFromBand to the left of xPt and is TextBoxWidth wide, both
            // shifted further left by offsetval. For example, suppose processunits returned its
            // input, with xPt (100,0), offset 5, width 30, height 10 and offsetval 0. The corners
            // are then (65,0), (95,0), (95,10) and (65,10).
            pt1 = new Point3d(-1.0 * processunits(dOffset + dTBWd) + xPt.X - offsetval, 0.0 + xPt.Y, 0);
            pt2 = new Point3d(-1.0 * processunits(dOffset) + xPt.X - offsetval, 0.0 + xPt.Y, 0);
            pt3 = new Point3d(-1.0 * processunits(dOffset) + xPt.X - offsetval, dBHd + xPt.Y, 0);
            pt4 = new Point3d(-1.0 * processunits(dOffset + dTBWd) + xPt.X - offsetval, dBHd + xPt.Y, 0);

           // The centre is the midpoint of the bottom edge raised by half the band height. In the
           // example above it is (80,5), usable as the anchor for the title text.
           return new Point3d((pt1.X + pt2.X) / 2, dBHd / 2.0 + xPt.Y, 0);


        }
    }
}
