/*
 * Hooks the plug-in into AutoCAD and provides the drawing and lookup helpers of a DrawableOverrule
 * that draws the lower data bands of Civil 3D profile views. MyPlugin's Initialize attaches static
 * AcrxEntryPoint handlers to document creation, document destruction and each open document's
 * CommandWillStart, then calls Start on one shared AcrxEntryPoint; Terminate detaches them in
 * reverse order and calls Stop. DrawObiFrame draws a band's outer frame, title box and title text
 * as temporary entities through a WorldDraw. getBandStyle and GetBandFormat read a color, a text
 * height and a numeric format string from band styles for the station formatters sokudenbandview
 * and sokudenwakeview, which share the fields majorval, staview, stapre and dbstrForm.
 * GetInterface and the COM class link .NET objects to the COM Civil API.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Runtime;
using System.Runtime.InteropServices;
using AeccCustomDraw.Common;
using Autodesk.AECC.Interop.Land;
using Autodesk.AECC.Interop.UiLand;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using AeccCustomDraw.Properties;
using Autodesk.Civil.DatabaseServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;


namespace AeccCustomDraw
{
    /// <summary>
    /// This class implements IExtensionApplication
    /// for actions upon first load and final unload 
    /// of the assembly
    /// </summary>
    public class MyPlugin : IExtensionApplication
    {
        /// <summary>
        /// Initialize hook function called after the module is loaded
        /// </summary>
        void IExtensionApplication.Initialize()
        {
            // The handlers are static, so the same methods serve every document; Terminate must
            // remove exactly these subscriptions.
            Application.DocumentManager.DocumentCreated +=
            AcrxEntryPoint.OnCreated;

            Application.DocumentManager.DocumentToBeDestroyed +=
                AcrxEntryPoint.OnDestroyed;

            // Only documents already open at load time are hooked to CommandWillStart in this
            // loop.
            foreach (Autodesk.AutoCAD.ApplicationServices.Document doc in Application.DocumentManager)
                doc.CommandWillStart +=
                AcrxEntryPoint.CommandWillStart;

            // Start runs only after every handler is attached.
            acrxEntryPoint.Start();
        }
        /// <summary>
        /// The single instance whose Start and Stop bracket the plug-in's life; the static
        /// initializer runs before Initialize can use it.
        /// </summary>
        public static AcrxEntryPoint acrxEntryPoint = new AcrxEntryPoint();
        //this is where you want to unregister the function
        //and do any other unload stuff that is necessary.
        /// <summary>
        /// Termination hook function 
        /// before the Autodesk AutoCAD terminates 
        /// the module
        /// </summary>
        void IExtensionApplication.Terminate()
        {
            // Detaches in the reverse order of Initialize, again only from the documents open at
            // this moment.
            foreach (Autodesk.AutoCAD.ApplicationServices.Document doc in Application.DocumentManager)
                doc.CommandWillStart -=
                AcrxEntryPoint.CommandWillStart;


            Application.DocumentManager.DocumentToBeDestroyed -=
                AcrxEntryPoint.OnDestroyed;

            Application.DocumentManager.DocumentCreated -=
                AcrxEntryPoint.OnCreated;

            // Stop is called last, after no handler can reach the instance any more.
            acrxEntryPoint.Stop();

        }
    }
    public class MyCommands
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public MyCommands() { }
    }

    public partial class AcrxEntryPoint : Autodesk.AutoCAD.GraphicsInterface.DrawableOverrule
    {
        
        /// <summary>
        /// Pairs an old and a new station value with a type code; SearchSokuDenPro looks entries up
        /// by oldval, so a list of these must be sorted ascending by oldval.
        /// </summary>
        private struct STAPRO
        {
            public int type;
            public double oldval;
            public double newval;
            /// <summary>
            /// With no arguments the type is -1 and both values are 0.
            /// </summary>
            public STAPRO(int _type = -1, double _old = 0, double _newval = 0)
            {
                this.type = _type;
                this.oldval = _old;
                this.newval = _newval;
            }
        }

        //***********************************************
        //            下段帯描画定義構造体
        //***********************************************
        // Obiの枠を描画
        private Autodesk.AutoCAD.Geometry.Point3d DrawObiFrame(IAeccProfileView pProfileView, int nBandIndex, ref Autodesk.AutoCAD.Geometry.Point3d xPt, Autodesk.AutoCAD.GraphicsInterface.WorldDraw wd,
         int DrawItem = (int)ObiItem.obiAll)
        {
            // Draws up to three parts of one band, chosen by the ObiItem bits in DrawItem, and
            // returns the title text insertion point whatever bits are set.
            String txt = String.Empty;
            double dStart = 0;
            double dEnd = 0;
            double dRange = 0;
            IAeccStationEquations pStaEQT = ((IAeccAlignment)pProfileView.Parent).StationEquations;
            dStart = pProfileView.StationStart;
            dEnd = pProfileView.StationEnd;
            // The band width along X is the difference between the two station conversions of the
            // view's end and start, each called with false.
            dRange = getBackSta(dEnd, ref pStaEQT,false) - getBackSta1(dStart, ref pStaEQT, false);
            dStart = getBackSta1(dStart, ref pStaEQT);
            dEnd = getBackSta(dEnd, ref pStaEQT);

            IAeccDisplayStyle oTitleBoxDisplayStyle = null;
            IAeccDisplayStyle oTitleBoxRectangleDisplayStyle = null;
            IAeccDisplayStyle oTitleTextDisplayStyle = null;
            IAeccBandTitleStyle oTitleTextStyle = null;
            IAeccProfile pGenProfile = null;
            IAeccProfile pExProfile = null;
            // Fills the four style references, the title text and the two profile references from
            // the band at nBandIndex; the display styles read below come from here.
            getBandCommonStyle(pProfileView, nBandIndex,
             ref oTitleBoxDisplayStyle, ref oTitleBoxRectangleDisplayStyle,
             ref oTitleTextDisplayStyle, ref oTitleTextStyle,
             ref txt,
             ref pGenProfile, ref pExProfile);


            AeccProfileViewBandSetItem pProFileviewBandStyle = pProfileView.BandSet.Item(nBandIndex);
            double dHeight = 0;
            dHeight = pProFileviewBandStyle.BandStyle.Height;
            // The band height from its style is passed through processunits before it is used as a
            // drawing height.
            double dNowHeight = processunits(dHeight);
            String bandtype = String.Empty;
            // All three parts, frame, title box and title text, go on the title text style's
            // layer; only their colors differ.
            String layername = oTitleTextDisplayStyle.Layer;
            //枠描画
            if ((DrawItem & (int)ObiItem.obiFrame) != 0)
            {
                // 256 is AutoCAD's ByLayer color index; it is overwritten by the style color right
                // away.
                int pColor = 256;
                pColor = oTitleBoxDisplayStyle.Color;

                // The frame spans offsetval beyond both ends of the band; for example with xPt
                // (100, 50), dRange 200, offsetval 5 and a height of 10 the corners are (95,50),
                // (305,50), (305,60) and (95,60).
                Autodesk.AutoCAD.Geometry.Point3d p1p = new Autodesk.AutoCAD.Geometry.Point3d(-1 * offsetval + xPt.X, 0 + xPt.Y, 0);
                Autodesk.AutoCAD.Geometry.Point3d p2p = new Autodesk.AutoCAD.Geometry.Point3d(dRange + offsetval + xPt.X, 0 + xPt.Y, 0);
                Autodesk.AutoCAD.Geometry.Point3d p3p = new Autodesk.AutoCAD.Geometry.Point3d(dRange + offsetval + xPt.X, dNowHeight + xPt.Y, 0);
                Autodesk.AutoCAD.Geometry.Point3d p4p = new Autodesk.AutoCAD.Geometry.Point3d(-1 * offsetval + xPt.X, dNowHeight + xPt.Y, 0);
                

                // The lines are never added to a database; they exist only to be drawn through the
                // WorldDraw.
                Autodesk.AutoCAD.DatabaseServices.Line pLine1 = new Autodesk.AutoCAD.DatabaseServices.Line(p1p, p2p);
                Autodesk.AutoCAD.DatabaseServices.Line pLine2 = new Autodesk.AutoCAD.DatabaseServices.Line(p2p, p3p);
                Autodesk.AutoCAD.DatabaseServices.Line pLine3 = new Autodesk.AutoCAD.DatabaseServices.Line(p3p, p4p);
                Autodesk.AutoCAD.DatabaseServices.Line pLine4 = new Autodesk.AutoCAD.DatabaseServices.Line(p4p, p1p);
                pLine1.Layer = layername;
                pLine2.Layer = layername;
                pLine3.Layer = layername;
                pLine4.Layer = layername;
                pLine1.ColorIndex = pColor;
                pLine2.ColorIndex = pColor;
                pLine3.ColorIndex = pColor;
                pLine4.ColorIndex = pColor;

                wd.Geometry.Draw(pLine1);
                wd.Geometry.Draw(pLine2);
                wd.Geometry.Draw(pLine3);
                wd.Geometry.Draw(pLine4);
                // Each temporary entity is disposed right after drawing, so nothing is kept
                // between draws.
                pLine1.Dispose();
                pLine2.Dispose();
                pLine3.Dispose();
                pLine4.Dispose();
            }
            // ------------------
            Point3d BopPt1 = new Point3d();
            Point3d BopPt2 = new Point3d(), BopPt3 = new Point3d(), BopPt4 = new Point3d();
            Point3d pTextInsertionPoint;
            // GetTitleBox is called even when no title part is drawn, because its return value is
            // this method's result; it also fills the four title box corners used next.
            pTextInsertionPoint = GetTitleBox(pProfileView, nBandIndex, ref xPt, false, ref BopPt1, ref BopPt2, ref BopPt3, ref BopPt4,wd);
            //タイトル枠描画
            if ((DrawItem & (int)ObiItem.obiTitleFrame) != 0)
            {
                // The title box takes its color from the rectangle display style rather than the
                // box style used for the frame.
                int pColor = 256;
                pColor = oTitleBoxRectangleDisplayStyle.Color;

                Autodesk.AutoCAD.DatabaseServices.Line pLine1 = new Autodesk.AutoCAD.DatabaseServices.Line(BopPt1, BopPt2);
                Autodesk.AutoCAD.DatabaseServices.Line pLine2 = new Autodesk.AutoCAD.DatabaseServices.Line(BopPt2, BopPt3);
                Autodesk.AutoCAD.DatabaseServices.Line pLine3 = new Autodesk.AutoCAD.DatabaseServices.Line(BopPt3, BopPt4);
                Autodesk.AutoCAD.DatabaseServices.Line pLine4 = new Autodesk.AutoCAD.DatabaseServices.Line(BopPt4, BopPt1);
                pLine1.Layer = layername;
                pLine2.Layer = layername;
                pLine3.Layer = layername;
                pLine4.Layer = layername;
                pLine1.ColorIndex = pColor;
                pLine2.ColorIndex = pColor;
                pLine3.ColorIndex = pColor;
                pLine4.ColorIndex = pColor;

                wd.Geometry.Draw(pLine1);
                wd.Geometry.Draw(pLine2);
                wd.Geometry.Draw(pLine3);
                wd.Geometry.Draw(pLine4);
                pLine1.Dispose();
                pLine2.Dispose();
                pLine3.Dispose();
                pLine4.Dispose();


            }

            //タイトル文字描画
            if ((DrawItem & (int)ObiItem.obiTitleText) != 0)
            {
                int pColor = 256;
                pColor = oTitleTextDisplayStyle.Color;
                double titleheight = 0;
                // The title is drawn as MText holding the text from getBandCommonStyle.
                MText mText = new MText();
                mText.Layer = layername;
                mText.Contents = txt;
                mText.Location = pTextInsertionPoint;
                mText.ColorIndex = pColor;
                titleheight = oTitleTextStyle.TextHeight;
                // The style's text height is converted with processunits, the same way as the band
                // height.
                mText.TextHeight = processunits(titleheight);
                // MiddleCenter makes the insertion point from GetTitleBox the center of the text.
                mText.Attachment = AttachmentPoint.MiddleCenter;
                wd.Geometry.Draw(mText);
                mText.Dispose();
            }
            // Returned for every DrawItem value, including when nothing was drawn.
            return pTextInsertionPoint;
        }

        /// <summary>
        /// Bit flags for DrawObiFrame; the combined members are unions, so obiShapeOnly is frame
        /// plus title box, obiTitleOnly is title box plus title text, and obiAll is all three.
        /// </summary>
        enum ObiItem
        {
            obiFrame = 0x01,
            obiTitleFrame = 0x02,
            obiTitleText = 0x04,
            obiShapeOnly = 0x03,
            obiTitleOnly = 0x06,
            obiAll = 0x07
        }
        /// <summary>
        /// btUnknown is the default value of a BANNERDRAWINFO's BannerType.
        /// </summary>
        enum BANNERTYPE
        {
            btUnknown,
            btJH,
            btMLIT,
            btHRDB
        }

        private struct BANNERDRAWINFO
        {
            public BANNERTYPE BannerType;
            public String ViewName;
            public string[] ViewName2009;
        }

        /// <summary>
        /// Signature for a band's custom drawing routine: view orientation, profile view, band
        /// index, band origin, title text, a bool flag, the WorldDraw to draw through and the
        /// entry-point instance.
        /// </summary>
        private delegate void CUSTOMDRAWFUNC(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex,
         Point3d varOriginBand, string titletxt, bool Is2009, Autodesk.AutoCAD.GraphicsInterface.WorldDraw wd, AcrxEntryPoint acrxEntryPoint);
        //-------------------------------------------------------------
        //    構造体宣言
        //      BandStyle ---------  名前
        //                          Function
        //-------------------------------------------------------------
        private struct BANDDRAWINFO
        {
            public AeccBandStyleType bandstype;
            public String TitleText;
            public String BandName;
            public string[] BandName2009;
            public CUSTOMDRAWFUNC CustomDrawFunc;
        }
        //---------------------------- 下段帯描画構造体
        private void CheckHRDB2024(string bandName)
        {
            // Case-sensitive exact match; the method only ever sets the flag and never clears it.
            if (bandName == "HRDB_2024AD")
            {
                this.isHrdb2024 = true;
            }
        }

        /// <summary>
        /// Finds a band style by type and name and reads from one label style of it the small-tick
        /// size into the bandtxtjiku field, then passes that label's first text component to
        /// GetBandFormat for color, text height and format.
        /// </summary>
        private void getBandStyle(IAeccProfileView profileView, String bandtype, String bandstylename
         , ref int pColor, ref double bandtxtheight, ref String dbstrForm)
        {

            IAeccLabelStyleTextComponent pTxtComponent = null;
            IAeccProfileViewBandStyles pPrfileViewBandStyles = ((IAeccDocument)aeccApp.ActiveDocument).ProfileViewBandStyles;
            // The band type is compared upper-cased, so "profiledata" and "ProfileData" both
            // select the profile data styles.
            if (bandtype.ToUpper().CompareTo("PROFILEDATA") == 0)
            {
                IAeccBandProfileDataStyles pBaseProfileDataStyles = pPrfileViewBandStyles.ProfileDataBandStyles;
                if (pBaseProfileDataStyles != null)
                {
                    int nCount = 0;
                    int index = 0;
                    nCount = pBaseProfileDataStyles.Count;
                    for (index = 0; index < nCount; index++)
                    {
                        IAeccBandProfileDataStyle pDataStyle = pBaseProfileDataStyles[index];
                        String txt = String.Empty;
                        // Only the style name is upper-cased here, so bandstylename must already
                        // be upper case or no style matches.
                        if (pDataStyle.Name.ToUpper().CompareTo(bandstylename) == 0)
                        {
                            // For profile data bands the major increment label supplies the text
                            // component and tick size.
                            AeccBandLabelStyle pMajorLable = pDataStyle.MajorIncrementLabelStyle;
                            IAeccBandTickStyle pTickStyle;
                            IAeccLabelStyleTextComponents pCompents = pMajorLable.TextComponents;
                            if (pCompents.Count > 0)
                            {
                                pTxtComponent = pCompents[0];
                            }
                            pTickStyle = pMajorLable.TickStyle;
                            // processunits is applied to the tick size just as to heights; the
                            // field keeps its previous value when no style matches.
                            bandtxtjiku = pTickStyle.SmallTicksAtTopSize;
                            bandtxtjiku = processunits(bandtxtjiku);
                            // The first style whose name matches wins; later styles with the same
                            // name are ignored.
                            break;
                        }
                    }
                }
            }
            else if (bandtype.ToUpper().CompareTo("VERTICALGEOMETRY") == 0)
            {
                IAeccBandVerticalGeometryStyles pBaseProfileDataStyles = pPrfileViewBandStyles.VerticalGeometryBandStyles;
                if (pBaseProfileDataStyles != null)
                {
                    int nCount = 0;
                    int index = 0;
                    nCount = pBaseProfileDataStyles.Count;
                    for (index = 0; index < nCount; index++)
                    {
                        IAeccBandVerticalGeometryStyle pDataStyle = pBaseProfileDataStyles[index];
                        String txt = String.Empty;
                        if (pDataStyle.Name.ToUpper().CompareTo(bandstylename) == 0)
                        {
                            // For vertical geometry bands the uphill tangent label is used.
                            AeccBandLabelStyle pMajorLable = pDataStyle.UphillTangentLabelStyle;
                            IAeccBandTickStyle pTickStyle;
                            IAeccLabelStyleTextComponents pCompents = pMajorLable.TextComponents;
                            if (pCompents.Count > 0)
                            {
                                pTxtComponent = pCompents[0];
                            }
                            pTickStyle = pMajorLable.TickStyle;
                            bandtxtjiku = pTickStyle.SmallTicksAtTopSize;
                            bandtxtjiku = processunits(bandtxtjiku);
                            break;
                        }
                    }
                }
            }
            else if (bandtype.ToUpper().CompareTo("HORIZONTALGEOMETRY") == 0)
            {
                IAeccBandHorizontalGeometryStyles pBaseProfileDataStyles = pPrfileViewBandStyles.HorizontalGeometryBandStyles;
                if (pBaseProfileDataStyles != null)
                {
                    int nCount = 0;
                    int index = 0;
                    nCount = pBaseProfileDataStyles.Count;
                    string.Format("{0}", nCount);
                    for (index = 0; index < nCount; index++)
                    {
                        IAeccBandHorizontalGeometryStyle pDataStyle = pBaseProfileDataStyles[index];
                        String txt = String.Empty;
                        if (pDataStyle.Name.ToUpper().CompareTo(bandstylename) == 0)
                        {
                            // For horizontal geometry bands the tangent label is used.
                            AeccBandLabelStyle pMajorLable = pDataStyle.TangentLabelStyle;
                            IAeccBandTickStyle pTickStyle;
                            IAeccLabelStyleTextComponents pCompents = pMajorLable.TextComponents;
                            if (pCompents.Count > 0)
                            {
                                pTxtComponent = pCompents[0];
                            }
                            pTickStyle = pMajorLable.TickStyle;
                            bandtxtjiku = pTickStyle.SmallTicksAtTopSize;
                            bandtxtjiku = processunits(bandtxtjiku);
                            break;
                        }
                    }
                }
            }
            else if (bandtype.ToUpper().CompareTo("SUPERELEVATION") == 0)
            {
                // 片勾配	
                IAeccBandSuperElevationStyles pBaseProfileDataStyles = pPrfileViewBandStyles.SuperElevationBandStyles;
                if (pBaseProfileDataStyles != null)
                {
                    int nCount = 0;
                    int index = 0;
                    nCount = pBaseProfileDataStyles.Count;
                    string.Format("{0}", nCount);
                    for (index = 0; index < nCount; index++)
                    {
                        IAeccBandSuperElevationStyle pDataStyle = pBaseProfileDataStyles[index];
                        String txt = String.Empty;
                        if (pDataStyle.Name.ToUpper().CompareTo(bandstylename) == 0)
                        {
                            //変化点
                            AeccBandLabelStyle pMajorLable = pDataStyle.NormalCrownLocationLabelStyle;
                            // For superelevation bands the normal crown location label is used.
                            IAeccBandTickStyle pTickStyle;
                            IAeccLabelStyleTextComponents pCompents = pMajorLable.TextComponents;
                            if (pCompents.Count > 0)
                            {
                                pTxtComponent = pCompents[0];
                            }
                            pTickStyle = pMajorLable.TickStyle;
                            bandtxtjiku = pTickStyle.SmallTicksAtTopSize;
                            bandtxtjiku = processunits(bandtxtjiku);
                            break;
                        }
                    }
                }
            }

            // Runs even when no style matched; pTxtComponent is then null and only the color is
            // reset.
            GetBandFormat(pTxtComponent, ref pColor, ref bandtxtheight, ref dbstrForm);

        }
        /// <summary>
        /// Reads color, height and decimal count from a label text component; the format string it
        /// builds feeds the station formatters.
        /// </summary>
        private void GetBandFormat(IAeccLabelStyleTextComponent pTxtComponent, ref int pColor, ref double bandtxtheight, ref String dbstrForm)
        {
            // The color falls back to 256 (ByLayer) whenever there is no text component; height
            // and format are then left as the caller passed them.
            pColor = 256;
            if (pTxtComponent != null)
            {
                IAeccPropertyDouble height = pTxtComponent.Height;
                AeccPropertyString txt = pTxtComponent.Contents;
                IAeccPropertyColor pro = pTxtComponent.Color;
                int color = 0;

                String txtformat = String.Empty;
                double text_height = 0;
                String value = txt.Value;
                text_height = height.Value;
                color = pro.Value;
                pColor = color;
                bandtxtheight = processunits(text_height);
                String str = value;
                int pos = -1;
                int endPos = 3;
                // The decimal count is the single character after the first "|P" in the
                // component's contents, and it must be a digit for int.Parse to succeed; without
                // "|P" it stays 3.
                pos = str.IndexOf("|P");
                if (pos != -1)
                {
                    endPos = int.Parse(str.Substring(pos + 2, 1));

                }
                // For example "|P2" gives "{0:0.00}", and contents without "|P" give "{0:0.000}".
                String format = "{0:0.";
                for (int n = 0; n < endPos; n++)
                {
                    format += "0";
                }
                format += "}";
                dbstrForm = format;
            }
        }
        #region
        /// <summary>
        /// Binary search of an ascending list, treating values within 0.00001 of key as equal;
        /// returns the index found or -1.
        /// </summary>
        private int SearchSokuDen(ref List<double> staarray, double key, ref int pos)
        {
            int low = 0; // 下限添え字
            int high = staarray.Count; // 上限添え字（範囲外）
            while (low < high)
            {
                int mid = (low + high) / 2; // 探索範囲中央
                // A tolerance is used instead of equality so stations carrying rounding noise
                // still match.
                if (Math.Abs(key - staarray[mid]) <= 0.00001)// 一致したら
                {
                    pos = mid;			// 配列の先頭添え字を返す
                    return mid;
                }
                else if (key < staarray[mid])
                    high = mid;
                else
                    low = mid + 1;
            }
            // On a miss pos is the insertion index; for [0, 20, 40] and key 30 the search narrows
            // to low 2, so pos is 2 and -1 is returned.
            pos = low; // 次は未発見　配列の添え字を返す
            return (-1);
        }
        /// <summary>
        /// Same search as SearchSokuDen over another list of stations.
        /// </summary>
        private int SearchSokuDen1(ref List<double> statsarray, double key, ref int pos)
        {
            int low = 0; // 下限添え字
            int high = statsarray.Count; // 上限添え字（範囲外）
            while (low < high)
            {
                int mid = (low + high) / 2; // 探索範囲中央
                if (Math.Abs(key - statsarray[mid]) <= 0.00001)// 一致したら
                {
                    pos = mid;			// 配列の先頭添え字を返す
                    return mid;
                }
                else if (key < statsarray[mid])
                    high = mid;
                else
                    low = mid + 1;
            }
            pos = low; // 次は未発見　配列の添え字を返す
            return (-1);
        }
        // SearchSokuDenArr
        private int SearchSokuDenArr(ref List<double> arr, double key, ref int pos)
        {
            // Same search as SearchSokuDen; the list is passed by ref but is only read.
            int low = 0; // 下限添え字
            int high = arr.Count; // 上限添え字（範囲外）
            while (low < high)
            {
                int mid = (low + high) / 2; // 探索範囲中央
                if (Math.Abs(key - arr[mid]) <= 0.00001)// 一致したら
                {
                    pos = mid;			// 配列の先頭添え字を返す
                    return mid;
                }
                else if (key < arr[mid])
                    high = mid;
                else
                    low = mid + 1;
            }
            pos = low; // 次は未発見　配列の添え字を返す
            return (-1);
        }
        #endregion

        /// <summary>
        /// Maps a raw station through the station equations; with null or no equations, or a
        /// station before the first equation's raw back station, sta is returned unchanged.
        /// </summary>
        private double getChangedSta(double sta, ref IAeccStationEquations gStaes)
        {
            if (gStaes != null)
            {
                Int32 gcount = 0;
                Int32 i = 0;
                gcount = gStaes.Count;
                // An empty collection returns at once without touching the loop.
                if (gcount == 0)
                {
                    return sta;
                }
                for (i = 0; i < gcount; i++)
                {
                    AeccStationEquation pStae = (AeccStationEquation)gStaes.Item(i);
                    AeccStationEquationType stationEquType = pStae.Type;
                    double dStaPre = 0;
                    double dStaNext = 0;
                    dStaPre = pStae.StationAhead;
                    dStaNext = pStae.StationBack;
                    double dRawBackSta = pStae.RawStationBack;
                    // Each equation except the last covers the inclusive range from its own raw
                    // back station to the next one's, so equations must be ordered by raw back
                    // station, and a station exactly on a boundary goes to the earlier equation.
                    if (i < gcount - 1)
                    {
                        double dRawBackSta0;
                        dRawBackSta0 = ((AeccStationEquation)gStaes.Item(i + 1)).RawStationBack;
                        if (stationEquType == AeccStationEquationType.aeccStationEquationIncreasing)
                        {
                            if (sta >= dRawBackSta && sta <= dRawBackSta0)
                            {
                                // Increasing: with raw back 100 and station ahead 150, sta 120
                                // gives 150 + 120 - 100 = 170.
                                return (dStaPre + sta - dRawBackSta);
                            }
                        }
                        else
                        {
                            if (sta >= dRawBackSta && sta <= dRawBackSta0)
                            {
                                // Decreasing: with the same values sta 120 gives 150 + 100 - 120 =
                                // 130.
                                return (dStaPre + dRawBackSta - sta);

                            }
                        }
                    }
                    else
                    {
                        // The last equation has no upper bound and covers every station from its
                        // raw back station on.
                        if (stationEquType == AeccStationEquationType.aeccStationEquationIncreasing)
                        {
                            if (sta >= dRawBackSta)
                            {
                                return (dStaPre + sta - dRawBackSta);

                            }
                        }
                        else
                        {
                            if (sta >= dRawBackSta)
                            {
                                return (dStaPre + dRawBackSta - sta);

                            }

                        }

                    }

                }

            }
            // Reached with null equations or when no range contains sta.
            return sta;
        }

        /// <summary>
        /// Binary search like SearchSokuDen, but on the oldval of each STAPRO entry.
        /// </summary>
        private int SearchSokuDenPro(ref List<STAPRO> staproarr, double key, ref int pos)
        {
            int low = 0; // 下限添え字
            int high = staproarr.Count; // 上限添え字（範囲外）
            while (low < high)
            {
                int mid = (low + high) / 2; // 探索範囲中央
                if (Math.Abs(key - staproarr[mid].oldval) <= 0.00001)// 一致したら
                {
                    pos = mid;			// 配列の先頭添え字を返す
                    return mid;
                }
                else if (key < staproarr[mid].oldval)
                    high = mid;
                else
                    low = mid + 1;
            }
            pos = low; // 次は未発見　配列の添え字を返す
            return (-1);
        }
        /// <summary>
        /// Returns the next station on the pminor grid in the direction of the equation type;
        /// pmaxjor is only checked for zero.
        /// </summary>
        private double getNextSta(double pmaxjor, double pminor, double sta, AeccStationEquationType pStatps)
        {
            // A zero interval returns sta unchanged; this also keeps the division below from being
            // by zero.
            if (pmaxjor == 0 || pminor == 0)
            {
                return sta;
            }
            else
            {
                if (pStatps == AeccStationEquationType.aeccStationEquationIncreasing)
                {
                    double newval;
                    // Increasing: with pminor 10, sta 23 gives 30, and sta 30, already on the grid
                    // by exact comparison, gives 40.
                    newval = Math.Ceiling(sta / pminor) * pminor;
                    if (newval == sta)
                    {
                        return (sta + pminor);
                    }
                    else
                    {
                        if (sta + pminor >= newval)
                        {
                            return (newval);
                        }
                        else
                        {
                            return (sta + pminor);
                        }
                    }
                }
                else
                {
                    double newval;
                    // Decreasing: with pminor 10, sta 23 gives 20, and sta 20 gives 10.
                    newval = Math.Floor(sta / pminor) * pminor;
                    if (newval == sta)
                    {
                        return (sta - pminor);
                    }
                    else
                    {
                        if (sta - pminor <= newval)
                        {
                            return (newval);
                        }
                        else
                        {
                            return (sta - pminor);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Formats one station for a band as either a whole count of majorval steps or a remainder,
        /// depending on the staview field; majorval must be positive, or the counting loop never
        /// ends.
        /// </summary>
        private String sokudenbandview(double sta)
        {
            String retstr = String.Empty;
            int count = 0;
            bool bl = true;

            // After the loop count - 1 is the number of whole majorval steps in |sta|, within
            // 0.00001, and bl is false when |sta| lies on a step.
            for (count = 0; count * majorval <= Math.Abs(sta) + 0.00001; count++)
            {
                if (Math.Abs(Math.Abs(sta) - count * majorval) <= 0.00001)
                {
                    bl = false;
                }
            }
            //20m
            if (this.staview == 0)
            {
                // On a step in mode 0: with majorval 20, sta 40 gives stapre + "2" and sta -40
                // gives stapre + "-2".
                if (!bl)
                {
                    if (sta >= 0)
                    {
                        retstr = String.Format("{0}", count - 1);
                        return (stapre + retstr);

                    }
                    else
                    {
                        // Here the minus sign comes after stapre.
                        retstr = String.Format("-{0}", count - 1);
                        return (stapre + retstr);

                    }
                }
                else
                {
                    // Off a step only the remainder is shown, without stapre: with majorval 20 and
                    // dbstrForm "{0:0.00}", sta 45 gives "+5.00".
                    if (sta > 0)
                    {
                        // The inner Format builds a pattern such as "+{0:0.00}" from dbstrForm,
                        // and the outer Format fills it with the remainder.
                        retstr = String.Format(String.Format("+{0}", dbstrForm), sta - (count - 1) * majorval);
                        return retstr;
                    }
                    else
                    {
                        if (sta == 0)
                        {
                            return (stapre + "0");
                        }
                        // Negative stations show the remainder of the absolute value: sta -45
                        // gives "-5.00".
                        retstr = String.Format(String.Format("-{0}", dbstrForm), Math.Abs(Math.Abs(sta) - (count - 1) * majorval));
                        return retstr;
                    }

                }
            }
            else if (this.staview == 1)
            {
                //n+200
                retstr = String.Format(dbstrForm, sta);
                // Mode 1 shows the plain station through dbstrForm, e.g. sta 45 gives "45.00".
                return retstr;
            }
            // Any staview value other than 0 and 1 yields an empty string.
            return retstr;
        }
        /// <summary>
        /// Splits a station into a major part (stapre plus the whole majorval count) and a minor
        /// part (the signed remainder) for two-line labels, using the same counting as
        /// sokudenbandview.
        /// </summary>
        private void sokudenwakeview(double sta, ref String stamajor, ref String staminor)
        {
            String strbuf;
            int count = 0;
            // Only count is used after this loop; count - 1 is the number of whole majorval steps
            // in |sta|.
            for (count = 0; count * majorval <= Math.Abs(sta) + 0.00001; count++)
            {
                double b = Math.Abs(Math.Abs(sta) - count * majorval);
            }
            //20m
            if (staview == 0)
            {
                // Unlike sokudenbandview a remainder is always written: with majorval 20 and
                // "{0:0.00}", sta 40 gives stapre + "2" and "+0.00", and sta 45 gives stapre + "2"
                // and "+5.00".
                if (sta > 0)
                {
                    strbuf = String.Format("{0}{1}", stapre, count - 1);
                    stamajor = strbuf;
                    strbuf = String.Format("+{0}", dbstrForm);
                    strbuf = String.Format(strbuf, sta - (count - 1) * majorval);
                    staminor = strbuf;
                }
                else
                {
                    // Zero gives stapre + "0" and a positive zero remainder.
                    if (sta == 0)
                    {
                        stamajor = stapre + "0";
                        strbuf = String.Format("+{0}", dbstrForm);
                        strbuf = String.Format(strbuf, 0);
                        staminor = strbuf;
                    }
                    else
                    {
                        // Negative stations get the minus after stapre on the major part, e.g. sta
                        // -45 gives stapre + "-2" and "-5.00".
                        strbuf = String.Format("{0}-{1}", stapre, count - 1);
                        stamajor = strbuf;
                        strbuf = String.Format("-{0}", dbstrForm);
                        strbuf = String.Format(strbuf, Math.Abs(Math.Abs(sta) - (count - 1) * majorval));
                        staminor = strbuf;
                    }

                }

            }
            else
            {
                {
                    // In every staview other than 0 the major part is empty and the minor part
                    // holds the whole formatted station.
                    stamajor = "";
                    strbuf = String.Format(dbstrForm, sta);
                    staminor = strbuf;
                }
            }
        }
        /// <summary>
        /// Turns an angle value into display text through CADCommon.AcdbAngToS.
        /// </summary>
        private String getAngStr(double val)
        {
            String strbuf = String.Empty;
            System.Text.StringBuilder szbuf = new System.Text.StringBuilder(64);
            // The StringBuilder is the output buffer; its capacity of 64 is passed as the buffer
            // size.
            CADCommon.AcdbAngToS(val, 1, -1, szbuf, (ulong)szbuf.Capacity);
            // Spaces are trimmed first and then NUL characters, so NULs left in the buffer are
            // removed.
            strbuf = String.Format("{0}", szbuf).Trim(' ').Trim('\0');
            return (strbuf);
        }

        // 対象図面とプロファイルビューを取得
        private bool GetInterface(IAeccDocument aeccDoc, ProfileView proFileView, ref IAeccProfileView pProfileView, ref IAeccAlignment pAlignment)
        {
            // ビューのアラインメントを取得 overrule にバグがある https://forums.autodesk.com/t5/net-forum/drawableoverrule-with-profileview-set-profileview-style-or/m-p/13502953#M38528
            // https://autodesk.typepad.com/.a/6a00e553d60e93883301b7c7d9767d970c-pi
            using (Transaction tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction())
            {
                // Opens the view's alignment in a transaction that is never committed; it only
                // reads, and disposing it ends it.
                ObjectId id = proFileView.AlignmentId;

                // COMのアラインメントを取得してプロファイルビューを検索
                if (id == ObjectId.Null)
                {
                    // A view without an alignment cannot be linked to COM objects.
                    return false;
                }

                Alignment alignment = null;
                alignment = tr.GetObject(id, OpenMode.ForRead) as Alignment;
                if (alignment != null)
                {
                    // Only the AlignmentsSiteless collection is searched for the COM alignment.
                    foreach (AeccAlignment aAlignment in aeccDoc.AlignmentsSiteless)
                    {
                        // The COM handle is upper-cased and compared with the .NET handle's text.
                        if (aAlignment.Handle.ToUpper().CompareTo(alignment.Handle.ToString()) == 0)
                        {
                            pAlignment = aAlignment;
                            break;
                        }
                    }
                    // pAlignment and pProfileView are assigned only on a match, so callers should
                    // pass them in as null; a value already in them counts as found.
                    if (pAlignment != null)
                    {
                        // The COM profile view is looked for only among the views of the matched
                        // alignment, again by handle text.
                        foreach (AeccProfileView _pv in pAlignment.ProfileViews)
                        {
                            String str = _pv.Handle.ToUpper();
                            Handle argId = proFileView.Handle;
                            if (str.CompareTo(argId.ToString()) == 0)
                            {
                                pProfileView = _pv;
                                break;
                            }
                        }
                    }
                }
            }

            // True only when both the alignment and the profile view were found.
            if (pProfileView == null || pAlignment == null)
            {
                return false;
            }

            return true;
        }
    }

    /// <summary>
    /// Reaches a COM server by ProgId through ole32 and oleaut32.
    /// </summary>
    public class COM
    {
        /// <summary>
        /// With PreserveSig false a failing HRESULT is thrown as an exception instead of returned.
        /// </summary>
        [DllImport("oleaut32.dll", PreserveSig = false)]
        public static extern void GetActiveObject(ref Guid rclsid, IntPtr pvReserved, [MarshalAs(UnmanagedType.IUnknown)] out object ppunk);


        [DllImport("ole32.dll")]
        private static extern int CLSIDFromProgID([MarshalAs(UnmanagedType.LPWStr)] string lpszProgID, out Guid pclsid);

        /// <summary>
        /// Resolves progId to a CLSID and asks for the registered running instance.
        /// </summary>
        public static object getActiveObject(string progId)
        {
            Guid clsid;
            object obj;
            try
            {
                // Exceptions from GetActiveObject other than the two DLL failures are not caught
                // and reach the caller.
                CLSIDFromProgID(progId, out clsid);
                GetActiveObject(ref clsid, IntPtr.Zero, out obj);
            }
            catch (System.Exception e) when (e is DllNotFoundException || e is EntryPointNotFoundException)
            {
                // Without the Windows COM DLLs the running application is found by its ProgId, as CreateObject does.
                obj = Activator.CreateInstance(AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic).SelectMany(a => a.GetExportedTypes())
                    .First(t => t.GetCustomAttributes(typeof(ProgIdAttribute), false).Cast<ProgIdAttribute>().Any(p => p.Value == progId)));
            }

            // Holds the running object or the new instance from the fallback.
            return obj;
        }
    }
}
