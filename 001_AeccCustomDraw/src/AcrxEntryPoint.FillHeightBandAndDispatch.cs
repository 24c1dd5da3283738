/*
 * Draws custom data bands for Civil 3D profile views from inside an AutoCAD drawable overrule.
 * JPAeccProfileViewBandDraw sets the text height from the drawing scale and reads station-label
 * settings into instance fields. It then finds the band style at the requested band index and
 * matches its type and name against the BandDrawInfo table through GetBandDrawInfo. On a match it
 * calls that entry's CustomDrawFunc, whose parameter list the static drawing methods here share.
 * Band text height and number format are instance fields that the entry method sets and the
 * drawing methods read and overwrite, so the entry method has to run first. GetBannerType does a
 * similar table lookup that maps a view style name to a banner type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Exception = Autodesk.AutoCAD.Runtime.Exception; // Explicit alias
using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AECC.Interop.Land;
using Autodesk.AECC.Interop.UiLand;
namespace AeccCustomDraw
{
    public partial class AcrxEntryPoint : DrawableOverrule
    {
        /// <summary>
        /// For each station from getAllStation that lies in the view's station range, draws a short
        /// tick down from the band top and one up from the band bottom. When the left-minus-right
        /// profile elevation difference there is positive, it also writes that value vertically at
        /// mid-band.
        /// </summary>
        private static void drawmoridotaka(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009,
            WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            /* 断面の下モリ土高*/
            IAeccProfileView pProfileView;
            pProfileView = profileView;

            IAeccAlignment pAlign;
            // The parent is cast with 'as', and the next line reads StationEquations from it, so
            // the view's parent must be an alignment.
            pAlign = pProfileView.Parent as IAeccAlignment;


            IAeccStationEquations pSTAEqu = pAlign.StationEquations;
            double sta1, sta2;
            double moviy;
            moviy = acrxEntryPoint.bandx / 2.0;


            Point3d originBand;
            originBand = varOriginBand;
            AeccProfileViewBandSetItem iBandSetItem;
            iBandSetItem = (AeccProfileViewBandSetItem)pProfileView.BandSet.Item(nBandIndex);
            double dHeight = 0.0;
            dHeight = iBandSetItem.BandStyle.Height;

            // This replaces the half-bandx value set above, so moviy becomes the band style height
            // after processunits and serves as the top edge offset of the band.
            moviy = acrxEntryPoint.processunits(dHeight);

            IAeccDisplayStyle pTopDispStyle = null;
            IAeccDisplayStyle pBotDispStyle = null;
            IAeccDisplayStyle pMidDispStyle = null;
            IAeccBandTitleStyle pTitleStyle = null;
            IAeccProfile pLeftProfile = null, pRightProfile = null;
            // Fills the display and title styles and the two profiles the band compares. The layer
            // for every tick and label comes from the middle display style.
            acrxEntryPoint.getBandCommonStyle(profileView, nBandIndex,
                ref pTopDispStyle, ref pBotDispStyle, ref pMidDispStyle, ref pTitleStyle,
                ref titletxt, ref pLeftProfile, ref pRightProfile);

            string layername = string.Empty;

            layername = pMidDispStyle.Layer;

            sta1 = pProfileView.StationStart;
            sta2 = pProfileView.StationEnd;

            // The results of these first two calls are not used. The assignments below set sta1
            // and sta2 to the values the same methods return, and those values bound which
            // stations are drawn and set the x offset.
            acrxEntryPoint.getBackSta(sta2, ref pSTAEqu, false);//20090112
            //測点表記の処理

            acrxEntryPoint.getBackSta1(sta1, ref pSTAEqu, false);//20090112

            sta1 = acrxEntryPoint.getBackSta1(sta1, ref pSTAEqu);
            sta2 = acrxEntryPoint.getBackSta(sta2, ref pSTAEqu);




            /* 下モリ土高表示*/


            if (Is2009)
            {
                double objectx, objecty;
                object referenceObjects;

                profileView.FindXYAtStationAndElevation(sta1, 0.0, out objectx, out objecty, out referenceObjects);
                originBand = new Point3d(objectx, originBand.Y, originBand.Z);
            }
            else
            {
                acrxEntryPoint.DrawObiFrame(profileView, nBandIndex, ref originBand, wd, (int)ObiItem.obiAll);
            }



            // The frame is already drawn at this point, so a band without both profiles still
            // shows its frame but gets no ticks or values.
            if (pLeftProfile == null || pRightProfile == null)
            {
                return;
            }

            int f_ug_color;
            double f_ug_txth;
            string f_ug_format;

            // 256 is AutoCAD's ByLayer color index. It stays in effect unless getBandStyle
            // supplies a color.
            f_ug_color = 256;
            f_ug_txth = acrxEntryPoint.bandtxtheight;
            f_ug_format = acrxEntryPoint.dbstrForm;

            acrxEntryPoint.getBandStyle(profileView, "profiledata", acrxEntryPoint.bandName,
                    ref f_ug_color, ref f_ug_txth, ref f_ug_format);

            // The style's text height and format are written back to the shared fields, so the
            // label formatting below and any later caller see the overrides.
            acrxEntryPoint.bandtxtheight = f_ug_txth;
            acrxEntryPoint.dbstrForm = f_ug_format;

            AeccProfiles proFiles;
            proFiles = pAlign.Profiles;

            AeccProfileType leftpro;
            AeccProfileType rightpro;
            leftpro = pLeftProfile.Type;
            rightpro = pRightProfile.Type;

            IAeccProfile vLeftpro;
            IAeccProfile vRightpro;
            // When one profile is finished ground and the other existing ground, vLeftpro is the
            // FG profile and vRightpro the EG profile, so v2 - v1 below is FG minus EG. Any other
            // pairing keeps the order given by getBandCommonStyle.
            if (leftpro == AeccProfileType.aeccProfileFG && rightpro == AeccProfileType.aeccProfileEG)
            {
                vLeftpro = pLeftProfile;
                vRightpro = pRightProfile;
            }
            else
            {
                if (rightpro == AeccProfileType.aeccProfileFG && leftpro == AeccProfileType.aeccProfileEG)
                {
                    vLeftpro = pRightProfile;
                    vRightpro = pLeftProfile;
                }
                else
                {
                    vLeftpro = pLeftProfile;
                    vRightpro = pRightProfile;
                }
            }

            List<double> Liststa, Listele;
            List<AcrxEntryPoint.STAPRO> listSTA;


            Liststa = new List<double>();
            Listele = new List<double>();
            listSTA = new List<AcrxEntryPoint.STAPRO>();
            // Only listSTA is read afterward. Its oldval gives each station to mark.
            acrxEntryPoint.getAllStation(profileView, pLeftProfile, pRightProfile, ref Liststa, ref Listele, ref listSTA);

            double leftstasta, leftendsta, rightstasta, rightendsta;
            leftstasta = 0;
            leftendsta = 0;
            rightstasta = 0;
            rightendsta = 0;

            // Each profile's station range. A difference is labeled only where a station falls
            // inside both ranges.
            leftstasta = vLeftpro.StartingStation;
            leftendsta = vLeftpro.EndingStation;
            rightstasta = vRightpro.StartingStation;
            rightendsta = vRightpro.EndingStation;

            int i;
            for (i = 0; i < listSTA.Count; i++)
            {
                double pval = listSTA[i].oldval;
                if (pval >= sta1 && pval <= sta2)
                {
                    string sval;
                    // The x position is the station offset from sta1 added to the band origin, at
                    // one drawing unit per station unit. For example, sta1 = 100, pval = 120 and
                    // origin X = 50 give x = 70.
                    Point3d iprt = new Point3d(pval - sta1 + originBand.X, moviy + originBand.Y, 0);
                    // This tick runs from the band top down by BandTextOffset. The pair below runs
                    // from the band bottom up by the same amount.
                    Point3d iprt2 = new Point3d(pval - sta1 + originBand.X, moviy - acrxEntryPoint.BandTextOffset + originBand.Y, 0);

                    Point3d iprt3 = new Point3d(pval - sta1 + originBand.X, 0 + originBand.Y, 0);
                    Point3d iprt4 = new Point3d(pval - sta1 + originBand.X, acrxEntryPoint.BandTextOffset + originBand.Y, 0);

                    Line acLine, acLine2;

                    acLine = new Line(iprt, iprt2);
                    acLine2 = new Line(iprt3, iprt4);


                    // The label anchor sits at half the band height. For example, a converted
                    // height of 10 puts it 5 units above the origin.
                    Point3d iprt5 = new Point3d(pval - sta1 + originBand.X, moviy / 2.0 + originBand.Y, 0);
                    if (pval >= leftstasta && pval <= leftendsta
                        && pval >= rightstasta && pval <= rightendsta)
                    {
                        double v1, v2;
                        v1 = 0;
                        v2 = 0;
                        v1 = vRightpro.ElevationAt(pval);
                        v2 = vLeftpro.ElevationAt(pval);

                        // Only positive differences are labeled. For example, FG 12.50 and EG
                        // 10.20 give 2.3, formatted with dbstrForm. A zero or negative difference
                        // gets no text, but the ticks are still drawn.
                        if (v2 - v1 > 0.0)
                        {
                            MText acText = new MText();
                            sval = string.Format(acrxEntryPoint.dbstrForm, (v2 - v1));
                            acText.ColorIndex = f_ug_color;
                            acText.Contents = sval;
                            acText.Location = iprt5;
                            // The text is rotated a quarter turn and centered on the anchor, so it
                            // reads along the tick.
                            acText.Rotation = Math.PI / 2.0;
                            acText.TextHeight = acrxEntryPoint.bandtxtheight;
                            acText.Attachment = AttachmentPoint.MiddleCenter;

                            acText.Layer = layername;

                            wd.Geometry.Draw(acText);
                        }
                    }

                    // Ticks are drawn for every in-range station, whether or not both profiles
                    // cover it.
                    acLine.Layer = layername;
                    acLine2.Layer = layername;
                    acLine.ColorIndex = f_ug_color;
                    acLine2.ColorIndex = f_ug_color;

                    wd.Geometry.Draw(acLine);
                    wd.Geometry.Draw(acLine2);
                }
            }
        }

        /// <summary>
        /// Draws the band frame only for names that are not 2009-style. For a 2009-style name it
        /// draws nothing.
        /// </summary>
        private static void DrawLegacyFrame(AeccDisplayOrientation viewMode, IAeccProfileView profileView, int nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009,
            WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            /* 縦断の肩高*/

            Point3d originBand;
            originBand = varOriginBand;
            if (!Is2009)
            {
                acrxEntryPoint.DrawObiFrame(profileView, nBandIndex, ref originBand, wd, (int)ObiItem.obiAll);
            }
        }
        /// <summary>
        /// Finds the first BandDrawInfo entry whose band style type matches and whose primary or
        /// alternate 2009 name matches the band name. The entry is copied into outDrawInfo, and the
        /// method reports whether the 2009 name matched.
        /// </summary>
        private bool GetBandDrawInfo(AeccBandStyleType bandstype, ref string bandName, ref bool Is2009, ref BANDDRAWINFO outDrawInfo)
        {
            for (int i = 0; i < BANDDRAWINFO_COUNT; i++)
            {
                if (bandstype == this.BandDrawInfo[i].bandstype)
                {
                    // IndexOf returning 0 means bandName begins with the entry's name. The first
                    // matching entry wins, so table order decides between overlapping prefixes.
                    if (bandName.IndexOf(this.BandDrawInfo[i].BandName) == 0)
                    {
                        Is2009 = false;
                        outDrawInfo = BandDrawInfo[i];
                        return true;
                    }
                    // Checks two alternate names per entry and skips empty slots. A prefix match
                    // here sets Is2009 to true.
                    for (int j = 0; j < 2; j++)
                    {
                        if (this.BandDrawInfo[i].BandName2009[j] != string.Empty && bandName.IndexOf(this.BandDrawInfo[i].BandName2009[j]) == 0)
                        {
                            Is2009 = true;
                            outDrawInfo = BandDrawInfo[i];
                            return true;
                        }
                    }
                }
            }
            // With no match, Is2009 is cleared and outDrawInfo keeps its previous value.
            Is2009 = false;

            return false;
        }

        /// <summary>
        /// Returns true only when a table entry matched and its custom draw function ran. It
        /// returns false on every early exit and whenever no entry matches.
        /// </summary>
        public bool JPAeccProfileViewBandDraw(
            Autodesk.Civil.DatabaseServices.ProfileView proFileView
            , Point3d varOriginBand
            , int nBandIndex
            , WorldDraw wd)
        {
            bool bOutputDefaultGraphics = false;
            string titletxt;
            titletxt = string.Empty;
            Autodesk.AutoCAD.DatabaseServices.Database db = HostApplicationServices.WorkingDatabase;
            dimscale = db.Dimscale;
            // A nonpositive DIMSCALE is treated as 1. The height is scale × 2.5 / 1000, so
            // DIMSCALE 100 gives 0.25.
            if (dimscale <= 0.0)
            {
                dimscale = 1.0;
            }
            bandtxtheight = dimscale * 2.5 / 1000.0;
            int lprec = db.Luprec;


            IAeccDocument pAcadDocument;
            pAcadDocument = (IAeccDocument)this.aeccApp.ActiveDocument;


            Autodesk.AutoCAD.Interop.Common.AcadDatabase acDocument;
            acDocument = this.acadApp.ActiveDocument.Database;


            IAeccDatabase acDbDocument;
            acDbDocument = (IAeccDatabase)this.aeccApp.ActiveDocument.Database;

            if (acDocument != null && acDbDocument != null)
            {
                IAeccSettingsRoot pSettingsRoot = acDbDocument.Settings;
                if (pSettingsRoot != null)
                {
                    IAeccSettingsDrawing pSettingsDrawing = pSettingsRoot.DrawingSettings;
                    if (pSettingsDrawing != null)
                    {
                        IAeccSettingsUnitZone pSettingsUnitZone = pSettingsDrawing.UnitZoneSettings;
                        if (pSettingsUnitZone != null)
                        {
                            double dScaleFactor = 1000;
                            // When the Civil drawing settings are reachable, their drawing scale
                            // replaces the DIMSCALE-based height. For example, 500 gives 1.25.
                            dScaleFactor = pSettingsUnitZone.DrawingScale;


                            bandtxtheight = dScaleFactor * 2.5 / 1000.0;

                        }
                    }
                }
            }

            IAeccAlignment pAlign = null;
            // GetInterface fills the pProfileView field and the alignment. If it fails, nothing
            // custom is drawn.
            if (GetInterface(pAcadDocument, proFileView, ref pProfileView, ref pAlign) == false)
            {
                return bOutputDefaultGraphics;
            }

            #region カスタムの前に既存のレンダラー
            // With no alignment, the label scan and dispatch are skipped and the method returns
            // false.
            if (pAlign != null)
            {
                AeccAlignmentLabelSet acLabelSet;
                acLabelSet = pAlign.LabelSet;
                IAeccLabelMajorStationSet pLabelMajorStationSet;
                IAeccLabelMinorStationSet pLabelMinorStationSet;
                pLabelMajorStationSet = acLabelSet.MajorStationLabelSet;
                pLabelMinorStationSet = acLabelSet.MinorStationLabelSet;
                int majorCnt = 0;
                int minorCnt = 0;
                int i = 0;
                majorCnt = pLabelMajorStationSet.Count;
                minorCnt = pLabelMinorStationSet.Count;
                staview = 0;
                stapre = string.Empty;

                // Only the first major-station label item is examined, because every branch
                // breaks. Its increment goes to majorval, the text before the first '<' in its
                // first text component goes to stapre, and staview becomes 1 when that text
                // contains "|FD".
                for (i = 0; i < majorCnt; i++)
                {
                    IAeccLabelMajorStationSetItem acLabelItem;
                    acLabelItem = pLabelMajorStationSet.Item(i);

                    if (acLabelItem.Type == AeccLabelSetType.aeccMajorStationLabels)
                    {
                        majorval = acLabelItem.Increment;



                        IAeccLabelStyleTextComponents acTextSet;
                        acTextSet = acLabelItem.Style.TextComponents;
                        if (acTextSet.Count <= 0)
                        {//文字コンポーネントが１個はありえない。
                            break;
                        }

                        string sval, stemp;
                        AeccPropertyString pAccPropertyStr;
                        pAccPropertyStr = ((IAeccLabelStyleTextComponent)acTextSet[0]).Contents;
                        stemp = string.Empty;
                        sval = pAccPropertyStr.Value;
                        int iPos;
                        iPos = -1;
                        iPos = sval.IndexOf("<");
                        if (iPos != -1)
                        {
                            stapre = sval.Substring(0, iPos);
                        }

                        if (sval.IndexOf("|FD") == -1)
                        {
                            //旧座標系 
                            break;
                        }
                        else
                        {
                            //2009年側
                            staview = 1;
                            break;
                        }
                    }
                }

                // When there are no minor labels, minorval falls back to the major increment.
                if (minorCnt <= 0)
                {
                    minorval = majorval;
                }


                // Takes the increment of the first minor-station item. Its text component is only
                // checked for presence.
                for (i = 0; i < minorCnt; i++)
                {
                    IAeccLabelMinorStationSetItem acLabelItem;
                    acLabelItem = pLabelMinorStationSet.Item(i);

                    if (acLabelItem.Type == AeccLabelSetType.aeccMinorStationLabels)
                    {
                        minorval = acLabelItem.Increment;
                        //桝杭ラベルのスタイルを取得
                        IAeccLabelStyleTextComponents acTextSet;
                        acTextSet = acLabelItem.Style.TextComponents;
                        if (acTextSet.Count <= 0)
                        { //文字コンポーネントが１個はありえない。
                            break;
                        }
                        _ = acTextSet[0];


                        break;
                    }
                }

                IAeccProfileViewBandSet pBandSet;
                pBandSet = pProfileView.BandSet;
                if (pBandSet != null)
                {
                    int bandcnt;
                    bandcnt = pBandSet.Count;
                    IAeccProfileViewBandSetItem acBandItem;
                    acBandItem = pBandSet.Item(nBandIndex);
                    IAeccBandStyle acBandStyle = null;
                    if (acBandItem != null)
                    {
                        // Any exception from reading BandStyle is swallowed. The style then stays
                        // null, and the method returns false without custom drawing.
                        try
                        {
                            acBandStyle = acBandItem.BandStyle;
                        }
                        catch
                        {
                        }

                        string acStyleName = string.Empty;
                        if (acBandStyle != null)
                        { //データバンド以外はnull になる。
                            acStyleName = acBandStyle.Name;
                            // The style name and type are stored in instance fields, and the
                            // lookup below uses them.
                            bandName = acStyleName;
                            bandstype = acBandStyle.Type;
                        }
                        else
                        {
                            return bOutputDefaultGraphics;
                        }

                    }
                    else
                    {
                        return bOutputDefaultGraphics;
                    }
                }
                else
                {
                    return bOutputDefaultGraphics;
                }

                bool is2009 = false;
                BANDDRAWINFO drawInfo = default(BANDDRAWINFO);
                {
                    // CheckHRDB2024 runs on the band name before isHrdb2024 is read. When it is
                    // set, is2009 is forced to true before dispatch, because GetBandDrawInfo
                    // clears it on a primary-name match.
                    CheckHRDB2024(bandName);
                    if (isHrdb2024)
                    {
                        is2009 = true;
                        if (GetBandDrawInfo(bandstype, ref bandName, ref is2009, ref drawInfo))
                        {
                            is2009 = true;
                            // viewMode here is the instance field. pProfileView is the field that
                            // GetInterface filled.
                            drawInfo.CustomDrawFunc(viewMode, pProfileView, nBandIndex, varOriginBand, drawInfo.TitleText, is2009, wd, this);
                            bOutputDefaultGraphics = true;
                        }
                    }
                    else
                    {
                        if (GetBandDrawInfo(bandstype, ref bandName, ref is2009, ref drawInfo))
                        {
                            drawInfo.CustomDrawFunc(viewMode, pProfileView, nBandIndex, varOriginBand, drawInfo.TitleText, is2009, wd, this);
                            bOutputDefaultGraphics = true;
                        }
                    }
                }
            }
            #endregion
            return bOutputDefaultGraphics;
        }
        /// <summary>
        /// Maps a view style name to a banner type by exact whole-name comparison, unlike the
        /// prefix match used for bands. It also reports whether an alternate 2009 name matched.
        /// </summary>
        private BANNERTYPE GetBannerType(ref string pviewstrStyle, ref bool Is2009)
        {

            for (int i = 0; i < BANNERDRAWINFO_COUNT; i++)
            {
                // Only the input is upper-cased. CompareTo is case-sensitive, so a table name
                // containing lowercase letters cannot match.
                if (pviewstrStyle.ToUpper().CompareTo(this.BannerDrawInfo[i].ViewName) == 0)
                {
                    Is2009 = false;
                    return BannerDrawInfo[i].BannerType;
                }
                for (int j = 0; j < 2; j++)
                {
                    if (BannerDrawInfo[i].ViewName2009[j] != "")
                    {
                        if (pviewstrStyle.ToUpper().CompareTo(BannerDrawInfo[i].ViewName2009[j]) == 0)
                        {
                            Is2009 = true;
                            return BannerDrawInfo[i].BannerType;
                        }
                    }
                }
            }

            // With no match, the result is btUnknown and Is2009 is cleared.
            Is2009 = false;
            return AcrxEntryPoint.BANNERTYPE.btUnknown;
        }
    }
}
