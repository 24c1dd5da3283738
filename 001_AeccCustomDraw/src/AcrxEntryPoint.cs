/*
 * Customises how Civil 3D profile views are drawn, by registering this object as a drawable
 * overrule for ProfileView and drawing band contents itself. The constructor fills two lookup
 * tables: one maps band style names and band types to drawing delegates, and one maps profile view
 * style names to banner kinds. Initialize attaches to the running AutoCAD and Civil land COM
 * applications, and Start and Stop add and remove the overrule. Static document event handlers
 * write the current command name into the shared MyPlugin.acrxEntryPoint instance. drawtankyori is
 * one band delegate: it labels each sorted station with its distance from the previous station.
 */
using Autodesk.AECC.Interop.Land;
using Autodesk.AECC.Interop.UiLand;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Colors;


namespace AeccCustomDraw
{
    public partial class AcrxEntryPoint:DrawableOverrule
    {
        /// <summary>
        /// Global name of the command now running, or empty between commands; it is written only
        /// through the static handlers on the shared MyPlugin.acrxEntryPoint instance, never on a
        /// particular document.
        /// </summary>
        string commandName;
        /// <summary>
        /// Running AutoCAD COM application, left null when Initialize cannot attach to it;
        /// IsAcadInstanceNull reports that case.
        /// </summary>
        IAcadApplication acadApp;
        /// <summary>
        /// Civil land COM application, obtained from acadApp in Initialize; it stays unset when
        /// acadApp is null.
        /// </summary>
        IAeccApplication aeccApp;
        AeccBandStyleType bandstype;
        /// <summary>
        /// Base band size; the constructor sets it to 40 and derives the default text height from
        /// it.
        /// </summary>
        double bandx;
        /// <summary>
        /// Text height for band labels; drawtankyori overwrites it with the value read by
        /// getBandStyle, so later bands start from the last value read.
        /// </summary>
        double bandtxtheight;
        double dimscale = 1000;
        string bandName;
        string stapre;
        double majorval;
        double minorval;
        int staview;
        double offsetval;
        /// <summary>
        /// Composite format string for band numbers; like bandtxtheight, it is replaced by the band
        /// style's format while drawing.
        /// </summary>
        string dbstrForm;
        double BandTextOffset;
        private IAeccProfileView pProfileView;
        private AeccDisplayOrientation viewMode;
        private bool isHrdb2024;
        /// <summary>
        /// Size of BandDrawInfo; every index from 0 to 31 is filled in the constructor.
        /// </summary>
        private const Int32 BANDDRAWINFO_COUNT = 32;
        /// <summary>
        /// Band lookup table. Each entry holds a band type, a title, one style name, a two-element
        /// array of further style names, and the delegate that draws that band. Several entries
        /// share a delegate.
        /// </summary>
        private readonly BANDDRAWINFO[] BandDrawInfo;
        private const Int32 BANNERDRAWINFO_COUNT = 3;
        private readonly BANNERDRAWINFO[] BannerDrawInfo;

        #region コマンド生成作成

        /// <summary>
        /// Builds both lookup tables and sets default band drawing values. A band kind gets one
        /// table row per naming family, so looking a style name up by either BandName or an element
        /// of BandName2009 finds the same delegate.
        /// </summary>
        public AcrxEntryPoint()
        {
            this.commandName = string.Empty;

            // Elements 0 of both tables are used without the `new` that later elements get; their
            // fields are then set in place on the array slot.
            this.BandDrawInfo = new BANDDRAWINFO[BANDDRAWINFO_COUNT];

            this.BandDrawInfo[0].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[0].TitleText = "単 距 離";
            this.BandDrawInfo[0].BandName = "JH_SD";
            this.BandDrawInfo[0].BandName2009 = new string[] { "JH_2009SD", "NEXCO_2009SD" };
            // The delegate is stored as a method group; every delegate here takes the same
            // parameters as drawtankyori, so the table can call any band uniformly.
            this.BandDrawInfo[0].CustomDrawFunc = drawtankyori;

            this.BandDrawInfo[1] = new BANDDRAWINFO();
            this.BandDrawInfo[1].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[1].TitleText = "単 距 離";
            this.BandDrawInfo[1].BandName = "MLIT_SD";
            this.BandDrawInfo[1].BandName2009 = new string[] { "MLIT_2009SD", "" };
            this.BandDrawInfo[1].CustomDrawFunc = drawtankyori;

            this.BandDrawInfo[2] = new BANDDRAWINFO();
            this.BandDrawInfo[2].bandstype = AeccBandStyleType.aeccBandStyleTypeGraph;
            this.BandDrawInfo[2].TitleText = "縦断線形図";
            this.BandDrawInfo[2].BandName = "JH_VG";
            this.BandDrawInfo[2].BandName2009 = new string[] { "JH_2009VG", "NEXCO_2009VG" };
            this.BandDrawInfo[2].CustomDrawFunc = drawjudansenkei1;

            this.BandDrawInfo[3] = new BANDDRAWINFO();
            this.BandDrawInfo[3].bandstype = AeccBandStyleType.aeccBandStyleTypeGraph;
            this.BandDrawInfo[3].TitleText = "縦断線形図";
            this.BandDrawInfo[3].BandName = "MLIT_VG";
            this.BandDrawInfo[3].BandName2009 = new string[] { "MLIT_2009VG", "" };
            this.BandDrawInfo[3].CustomDrawFunc = drawjudansenkei;
            
            this.BandDrawInfo[4] = new BANDDRAWINFO();
            this.BandDrawInfo[4].bandstype = AeccBandStyleType.aeccBandStyleTypeGraph;
            this.BandDrawInfo[4].TitleText = "縦断線形図";
            this.BandDrawInfo[4].BandName = "HRDB_VG";
            this.BandDrawInfo[4].BandName2009 = new string[] { "HRDB_2009VG", "" };
            this.BandDrawInfo[4].CustomDrawFunc = drawjudansenkei2;
            
            this.BandDrawInfo[5] = new BANDDRAWINFO();
            this.BandDrawInfo[5].bandstype = AeccBandStyleType.aeccBandStyleTypeHorizontalGeometry;
            this.BandDrawInfo[5].TitleText = "平面線形曲率図";
            this.BandDrawInfo[5].BandName = "JH_HG";
            this.BandDrawInfo[5].BandName2009 = new string[] { "JH_2009HG", "NEXCO_2009HG" };
            this.BandDrawInfo[5].CustomDrawFunc = DrawHeimen;

            this.BandDrawInfo[6] = new BANDDRAWINFO();
            this.BandDrawInfo[6].bandstype = AeccBandStyleType.aeccBandStyleTypeHorizontalGeometry;
            this.BandDrawInfo[6].TitleText = "平面線形曲率図";
            this.BandDrawInfo[6].BandName = "MLIT_HG";
            this.BandDrawInfo[6].BandName2009 = new string[] { "MLIT_2009HG", "" };
            this.BandDrawInfo[6].CustomDrawFunc = DrawHeimen1;
           
            this.BandDrawInfo[7] = new BANDDRAWINFO();
            this.BandDrawInfo[7].bandstype = AeccBandStyleType.aeccBandStyleTypeHorizontalGeometry;
            this.BandDrawInfo[7].TitleText = "平面線形曲率図";
            this.BandDrawInfo[7].BandName = "HRDB_HG";
            this.BandDrawInfo[7].BandName2009 = new string[] { "HRDB_2009HG", "" };
            this.BandDrawInfo[7].CustomDrawFunc = DrawHeimen2;

            this.BandDrawInfo[8] = new BANDDRAWINFO();
            this.BandDrawInfo[8].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[8].TitleText = "累加距離";
            this.BandDrawInfo[8].BandName = "JH_DS";
            this.BandDrawInfo[8].BandName2009 = new string[] { "JH_2009DS", "NEXCO_2009DS" };
            this.BandDrawInfo[8].CustomDrawFunc = drawruikakyori;
            
            this.BandDrawInfo[9] = new BANDDRAWINFO();
            this.BandDrawInfo[9].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[9].TitleText = "累加距離";
            this.BandDrawInfo[9].BandName = "MLIT_DS";
            this.BandDrawInfo[9].BandName2009 = new string[] { "MLIT_2009DS", "" };
            this.BandDrawInfo[9].CustomDrawFunc = drawruikakyori;

            this.BandDrawInfo[10] = new BANDDRAWINFO();
            this.BandDrawInfo[10].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[10].TitleText = "測　　点";
            this.BandDrawInfo[10].BandName = "JH_ST";
            this.BandDrawInfo[10].BandName2009 = new string[] { "JH_2009ST", "NEXCO_2009ST" };
            this.BandDrawInfo[10].CustomDrawFunc = drawsokuten;

            this.BandDrawInfo[11] = new BANDDRAWINFO();
            this.BandDrawInfo[11].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[11].TitleText = "測　　点";
            this.BandDrawInfo[11].BandName = "MLIT_ST";
            this.BandDrawInfo[11].BandName2009 = new string[] { "MLIT_2009ST", "" };
            this.BandDrawInfo[11].CustomDrawFunc = drawsokuten;

            this.BandDrawInfo[12] = new BANDDRAWINFO();
            this.BandDrawInfo[12].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[12].TitleText = "測　　点";
            this.BandDrawInfo[12].BandName = "HRDB_ST";
            this.BandDrawInfo[12].BandName2009 = new string[] { "HRDB_2009ST", "" };
            this.BandDrawInfo[12].CustomDrawFunc = drawsokuten;

            this.BandDrawInfo[13] = new BANDDRAWINFO();
            this.BandDrawInfo[13].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[13].TitleText = "地 盤 高";
            this.BandDrawInfo[13].BandName = "JH_GH";
            this.BandDrawInfo[13].BandName2009 = new string[] { "JH_2009GH", "NEXCO_2009GH" };
            this.BandDrawInfo[13].CustomDrawFunc = drawjibantaka;

            this.BandDrawInfo[14] = new BANDDRAWINFO();
            this.BandDrawInfo[14].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[14].TitleText = "地 盤 高";
            this.BandDrawInfo[14].BandName = "MLIT_GH";
            this.BandDrawInfo[14].BandName2009 = new string[] { "MLIT_2009GH", "" };
            this.BandDrawInfo[14].CustomDrawFunc = drawjibantaka;

            this.BandDrawInfo[15] = new BANDDRAWINFO();
            this.BandDrawInfo[15].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[15].TitleText = "地 盤 高";
            this.BandDrawInfo[15].BandName = "HRDB_GH";
            this.BandDrawInfo[15].BandName2009 = new string[] { "HRDB_2009GH", "" };
            this.BandDrawInfo[15].CustomDrawFunc = drawjibantaka;

            this.BandDrawInfo[16] = new BANDDRAWINFO();
            this.BandDrawInfo[16].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[16].TitleText = "計 画 高";
            this.BandDrawInfo[16].BandName = "JH_PH";
            this.BandDrawInfo[16].BandName2009 = new string[] { "JH_2009PH", "NEXCO_2009PH" };
            this.BandDrawInfo[16].CustomDrawFunc = DrawDesignPlanBand;

            this.BandDrawInfo[17] = new BANDDRAWINFO();
            this.BandDrawInfo[17].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[17].TitleText = "計 画 高";
            this.BandDrawInfo[17].BandName = "MLIT_PH";
            this.BandDrawInfo[17].BandName2009 = new string[] { "MLIT_2009PH", "" };
            this.BandDrawInfo[17].CustomDrawFunc = DrawDesignPlanBand;

            this.BandDrawInfo[18] = new BANDDRAWINFO();
            this.BandDrawInfo[18].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[18].TitleText = "施工基面高";
            this.BandDrawInfo[18].BandName = "HRDB_PH";
            this.BandDrawInfo[18].BandName2009 = new string[] { "HRDB_2009PH", "" };
            this.BandDrawInfo[18].CustomDrawFunc = DrawDesignPlanBand;

            this.BandDrawInfo[19] = new BANDDRAWINFO();
            this.BandDrawInfo[19].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[19].TitleText = "切 土 高";
            this.BandDrawInfo[19].BandName = "JH_CT";
            this.BandDrawInfo[19].BandName2009 = new string[] { "JH_2009CT", "NEXCO_2009CT" };
            this.BandDrawInfo[19].CustomDrawFunc = drawkiridotaka;

            this.BandDrawInfo[20] = new BANDDRAWINFO();
            this.BandDrawInfo[20].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[20].TitleText = "切 土 高";
            this.BandDrawInfo[20].BandName = "MLIT_CT";
            this.BandDrawInfo[20].BandName2009 = new string[] { "MLIT_2009CT", "" };
            this.BandDrawInfo[20].CustomDrawFunc = drawkiridotaka;

            this.BandDrawInfo[21] = new BANDDRAWINFO();
            this.BandDrawInfo[21].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[21].TitleText = "切 土 高";
            this.BandDrawInfo[21].BandName = "HRDB_CUT";
            this.BandDrawInfo[21].BandName2009 = new string[] { "HRDB_2009CUT", "" };
            this.BandDrawInfo[21].CustomDrawFunc = drawkiridotaka;

            this.BandDrawInfo[22] = new BANDDRAWINFO();
            this.BandDrawInfo[22].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[22].TitleText = "盛 土 高";
            this.BandDrawInfo[22].BandName = "JH_FL";
            this.BandDrawInfo[22].BandName2009 = new string[] { "JH_2009FL", "NEXCO_2009FL" };
            this.BandDrawInfo[22].CustomDrawFunc = drawmoridotaka;

            this.BandDrawInfo[23] = new BANDDRAWINFO();
            this.BandDrawInfo[23].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[23].TitleText = "盛 土 高";
            this.BandDrawInfo[23].BandName = "MLIT_FL";
            this.BandDrawInfo[23].BandName2009 = new string[] { "MLIT_2009FL", "" };
            this.BandDrawInfo[23].CustomDrawFunc = drawmoridotaka;

            this.BandDrawInfo[24] = new BANDDRAWINFO();
            this.BandDrawInfo[24].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[24].TitleText = "盛 土 高";
            this.BandDrawInfo[24].BandName = "HRDB_FIL";
            this.BandDrawInfo[24].BandName2009 = new string[] { "HRDB_2009FIL", "" };
            this.BandDrawInfo[24].CustomDrawFunc = drawmoridotaka;

            this.BandDrawInfo[25] = new BANDDRAWINFO();
            this.BandDrawInfo[25].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[25].TitleText = "補 正 値";
            this.BandDrawInfo[25].BandName = "HRDB_AD";
            this.BandDrawInfo[25].BandName2009 = new string[] { "HRDB_2009AD", "" };
            this.BandDrawInfo[25].CustomDrawFunc = drawhoseichi;

            //追加2024
            this.BandDrawInfo[26] = new BANDDRAWINFO();
            this.BandDrawInfo[26].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[26].TitleText = "補 正 値";
            this.BandDrawInfo[26].BandName = "HRDB_2024AD";
            this.BandDrawInfo[26].BandName2009 = new string[] { "HRDB_2024AD", "" };
            this.BandDrawInfo[26].CustomDrawFunc = drawhoseichi;

            this.BandDrawInfo[27] = new BANDDRAWINFO();
            this.BandDrawInfo[27].bandstype = AeccBandStyleType.aeccBandStyleTypeText;
            this.BandDrawInfo[27].TitleText = "仮施工基面高";
            this.BandDrawInfo[27].BandName = "HRDB_SH";
            this.BandDrawInfo[27].BandName2009 = new string[] { "HRDB_2009SH", "" };
            this.BandDrawInfo[27].CustomDrawFunc = drawkarikimentaka;

            //追加2024
            this.BandDrawInfo[28] = new BANDDRAWINFO();
            this.BandDrawInfo[28].bandstype = AeccBandStyleType.aeccBandStyleTypeGraph;
            this.BandDrawInfo[28].TitleText = "補正区分";
            this.BandDrawInfo[28].BandName = "HRDB_VC";
            this.BandDrawInfo[28].BandName2009 = new string[] { "HRDB_2009VC", "" };
            this.BandDrawInfo[28].CustomDrawFunc = drawhoseikubun;

            this.BandDrawInfo[29] = new BANDDRAWINFO();
            // Feature-type bands: the three 拡幅 rows all go to DrawLegacyFrame whatever their
            // naming family.
            this.BandDrawInfo[29].bandstype = AeccBandStyleType.aeccBandStyleTypeFeature;
            this.BandDrawInfo[29].TitleText = "拡幅";
            this.BandDrawInfo[29].BandName = "JH_MI";
            this.BandDrawInfo[29].BandName2009 = new string[] { "JH_2009MI", "NEXCO_2009MI" };
            this.BandDrawInfo[29].CustomDrawFunc = DrawLegacyFrame;

            this.BandDrawInfo[30] = new BANDDRAWINFO();
            this.BandDrawInfo[30].bandstype = AeccBandStyleType.aeccBandStyleTypeFeature;
            this.BandDrawInfo[30].TitleText = "拡幅";
            this.BandDrawInfo[30].BandName = "MLIT_MI";
            this.BandDrawInfo[30].BandName2009 = new string[] { "MLIT_2009MI", "" };
            this.BandDrawInfo[30].CustomDrawFunc = DrawLegacyFrame;

            this.BandDrawInfo[31] = new BANDDRAWINFO();
            this.BandDrawInfo[31].bandstype = AeccBandStyleType.aeccBandStyleTypeFeature;
            this.BandDrawInfo[31].TitleText = "拡幅";
            this.BandDrawInfo[31].BandName = "HRDB_MI";
            this.BandDrawInfo[31].BandName2009 = new string[] { "HRDB_2009MI", "" };
            this.BandDrawInfo[31].CustomDrawFunc = DrawLegacyFrame;
            

            // Banner lookup table: it maps a profile view style name, or one of two alternate
            // names, to one of three banner kinds.
            this.BannerDrawInfo = new BANNERDRAWINFO[BANNERDRAWINFO_COUNT];

            this.BannerDrawInfo[0].BannerType = BANNERTYPE.btJH;
            this.BannerDrawInfo[0].ViewName = "JH_PFVSTYLE";
            this.BannerDrawInfo[0].ViewName2009 = new string[] { "JH_2009縦断図スタイル", "NEXCO_2009縦断図スタイル" };

            this.BannerDrawInfo[1].BannerType = BANNERTYPE.btMLIT;
            this.BannerDrawInfo[1].ViewName = "MLIT_PFVSTYLE";
            this.BannerDrawInfo[1].ViewName2009 = new string[] { "MLIT_2009縦断図スタイル", "MLIT_縦断図スタイル" };

            this.BannerDrawInfo[2].BannerType = BANNERTYPE.btHRDB;
            this.BannerDrawInfo[2].ViewName = "HRDB_PFVSTYLE";
            this.BannerDrawInfo[2].ViewName2009 = new string[] { "HRDB_2009縦断図スタイル", "HRDB_2024縦断図スタイル" };

            // Defaults used until a band style supplies its own values: 0.05 × 40 gives a text
            // height of 2.
            this.bandx = 40;
            this.bandtxtheight = 0.05 * this.bandx;
            // Sets 1000 again, the same value as the field initializer.
            this.dimscale = 1000;
            this.bandName = string.Empty;
            this.stapre = string.Empty;
            this.majorval = 100;
            this.minorval = 20;
            this.staview = 0;
            this.offsetval = 20;
            // Three decimal places, e.g. 12.3456 formats as "12.346".
            this.dbstrForm = "{0:0.000}";
            // Length of the short tick lines drawn at each band edge; drawtankyori uses it as-is.
            this.BandTextOffset = 1;
            isHrdb2024 = false;
        }

        /// <summary>
        /// Attaches to already running COM servers instead of starting new ones. Call it before
        /// anything that needs acadApp or aeccApp.
        /// </summary>
        public void Initialize()
        {
            string sAppAcad = "AutoCAD.Application";
            string sAppLand = "AeccXUiLand.AeccApplication.13.9";

            // Any failure to find a running AutoCAD is swallowed; acadApp then stays null and the
            // land application is not requested.
            try
            {
                this.acadApp = (IAcadApplication)COM.getActiveObject(sAppAcad);
            }
            catch (System.Exception)
            {
            }
            if (this.acadApp != null)
            {
                this.acadApp.Visible = true;
                // The Civil land application is reached through AutoCAD's GetInterfaceObject using
                // its versioned ProgID, so it always loads inside the AutoCAD session found above.
                this.aeccApp = (IAeccApplication)this.acadApp.GetInterfaceObject(sAppLand);
            }
        }

        /// <summary>
        /// Registers this overrule for the ProfileView runtime class and turns on overruling, so
        /// the custom drawing code runs when profile views are drawn.
        /// </summary>
        public void Start() 
        {
            Autodesk.AutoCAD.Runtime.Overrule.AddOverrule(Autodesk.AutoCAD.Runtime.RXObject.GetClass(typeof(Autodesk.Civil.DatabaseServices.ProfileView) ), this, true);
            // Overruling is a single process-wide switch, not a per-overrule setting.
            Autodesk.AutoCAD.Runtime.Overrule.Overruling = true;
        } 

        /// <summary>
        /// Undoes Start by removing the overrule for ProfileView and switching process-wide
        /// overruling off.
        /// </summary>
        public void Stop()
        {
            Autodesk.AutoCAD.Runtime.Overrule.RemoveOverrule(Autodesk.AutoCAD.Runtime.RXObject.GetClass(typeof(Autodesk.Civil.DatabaseServices.ProfileView)), this);
            Autodesk.AutoCAD.Runtime.Overrule.Overruling = false;
        } 

        /// <summary>
        /// Lets callers find out whether Initialize failed to attach to AutoCAD before they use
        /// COM-based features.
        /// </summary>
        public bool IsAcadInstanceNull()
        {
            return this.acadApp == null;
        }

        // コマンド開始時の処理。
        public static void CommandWillStart(Object sender, Autodesk.AutoCAD.ApplicationServices.CommandEventArgs e)
        {
            // GlobalCommandName is the language-independent command name, so checks against
            // commandName do not depend on a localized AutoCAD.
            MyPlugin.acrxEntryPoint.commandName = e.GlobalCommandName;
        }

        // ドキュメント作成時の処理。
        public static void OnCreated(Object senderObj, Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs docColDocActEvtArgs)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = docColDocActEvtArgs.Document;
            // Hooks both command events on each new document so commandName follows command
            // activity in every open drawing.
            doc.CommandWillStart += new Autodesk.AutoCAD.ApplicationServices.CommandEventHandler(CommandWillStart);
            doc.CommandEnded += new Autodesk.AutoCAD.ApplicationServices.CommandEventHandler(OnCommandEnded);
        }

        // ドキュメントクローズ時の処理。
        public static void OnDestroyed(Object senderObj, Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs docColDocActEvtArgs)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = docColDocActEvtArgs.Document;
            // Removing with a new delegate instance still detaches the handler, because delegates
            // for the same static method compare equal.
            doc.CommandWillStart -= new Autodesk.AutoCAD.ApplicationServices.CommandEventHandler(CommandWillStart);
            doc.CommandEnded -= new Autodesk.AutoCAD.ApplicationServices.CommandEventHandler(OnCommandEnded);
        }

        private static void OnCommandEnded(object sender, Autodesk.AutoCAD.ApplicationServices.CommandEventArgs e)
        {
            // Clears the name when a command finishes, so an empty commandName means no command is
            // running in any document.
            MyPlugin.acrxEntryPoint.commandName = string.Empty;
        }

        /// <summary>
        /// Orders STAPRO items by oldval with a tolerance of 0.0001 and reports near-equal values
        /// as equal. For example, 100.00005 against 100.0 returns 0, while 100.2 against 100.0
        /// returns 1.
        /// </summary>
        private static int StaCmp(STAPRO sta1, STAPRO sta2)
        {
            double val = sta1.oldval - sta2.oldval;
            if (Math.Abs(val) < 0.0001)
            {
                return 0;
            }
            else if (val >= 0)
            {
                return 1;
            }
            else
            {
                return -1;
            }

        }

        #endregion コマンド生成作成

        #region 帯グラフ自由作成

        /// <summary>
        /// Draws the band that labels each station with its distance from the previous station. It
        /// reads the band height and layer from the band's styles and collects all stations through
        /// getAllStation, then sorts them. For each station that falls inside the view's station
        /// range, it draws two edge ticks and a vertical text.
        /// </summary>
        private static void drawtankyori(AeccDisplayOrientation viewMode, IAeccProfileView profileView,
             Int32 nBandIndex, Point3d varOriginBand, string titletxt, bool Is2009
            , WorldDraw wd, AcrxEntryPoint acrxEntryPoint)
        {
            IAeccProfileView pProfileView = profileView;
            // The profile view's parent is used as an alignment so its station equations can
            // adjust the view's start and end stations below.
            IAeccStationEquations pStaEQT = ((IAeccAlignment)pProfileView.Parent).StationEquations;
            double pSta1;
            double pSta2;
            // This starting value of bandx / 2 (20 by default) is overwritten below by the
            // converted band height.
            double txtMoveY = acrxEntryPoint.bandx / 2;

            IAeccProfileViewBandSetItem varBandSetItem = ((IAeccProfileViewBandSet)pProfileView.BandSet).Item(nBandIndex);
            double BandValue = 0.0;
            // Band height from the band style, in the units the style stores; processunits turns
            // it into drawing distance, and it becomes the y offset of the band's top edge.
            BandValue = varBandSetItem.BandStyle.Height;

            //実ファイルの座標系
            txtMoveY = acrxEntryPoint.processunits(BandValue);
            IAeccDisplayStyle pPlainTextStyle = null;
            IAeccDisplayStyle varLineAndCurveStyle = null;
            IAeccDisplayStyle varRepeatingTextStyle = null;
            IAeccBandTitleStyle varBandTitleStyle = null;
            IAeccProfile pHProfile = null;
            IAeccProfile pProfile = null;

            acrxEntryPoint.getBandCommonStyle(profileView, nBandIndex, ref pPlainTextStyle
                , ref varLineAndCurveStyle, ref varRepeatingTextStyle, ref varBandTitleStyle
                , ref titletxt, ref pHProfile, ref pProfile);

            // All lines and text drawn here go on the repeating text style's layer.
            string L = varRepeatingTextStyle.Layer;

            pSta1 = pProfileView.StationStart;
            pSta2 = pProfileView.StationEnd;

            acrxEntryPoint.getBackSta(pSta2, ref pStaEQT, false);
            acrxEntryPoint.getBackSta1(pSta1, ref pStaEQT, false);

            // The view limits are converted with getBackSta1 and getBackSta so they can be
            // compared with the stapro station values and used as the x reference.
            pSta1 = acrxEntryPoint.getBackSta1(pSta1, ref pStaEQT);
            pSta2 = acrxEntryPoint.getBackSta(pSta2, ref pStaEQT);

            Point3d realoriginBand = varOriginBand;

            // For 2009-style bands, the band origin's x is moved to where the view's start station
            // lies in the graph (found at elevation 0), while the band's own y and z are kept.
            // Other bands draw their frame first.
            if (Is2009)
            {
                double pX = 0.0;
                double pY = 0.0;
                object pVOLine = null;
                pProfileView.FindXYAtStationAndElevation(pSta1, 0.0, out pX, out pY, out pVOLine);
                realoriginBand = new Point3d(pX, realoriginBand.Y, realoriginBand.Z);
            }
            else
            {
                // realoriginBand is passed by ref, so the frame drawing can change the origin that
                // every station position below is measured from.
                acrxEntryPoint.DrawObiFrame(profileView,nBandIndex , ref realoriginBand, wd, (int)ObiItem.obiAll);
                //2024対応
                acrxEntryPoint.DrawObiFrame(profileView, nBandIndex, ref realoriginBand, wd, (int)ObiItem.obiAll);
            }

            // 256 is the AutoCAD ByLayer color index; it is used unless getBandStyle supplies
            // another color.
            Int32 nr = 256;
            double txtH = acrxEntryPoint.bandtxtheight;
            string format = acrxEntryPoint.dbstrForm;
            acrxEntryPoint.getBandStyle(profileView, "profiledata", acrxEntryPoint.bandName, ref nr, ref txtH, ref format);

            // The height and format read from the band style are stored back on the shared
            // instance, so they also become the defaults for other bands drawn later.
            acrxEntryPoint.bandtxtheight = txtH;
            acrxEntryPoint.dbstrForm = format;

            List<double> stations = new List<double>();
            List<double> offsets = new List<double>();
            List<STAPRO> stapro = new List<STAPRO>();
            // stations and offsets are filled too, but only stapro is read in this method.
            acrxEntryPoint.getAllStation(profileView, pHProfile, pProfile, ref stations, ref offsets, ref stapro);

            //20140505時間がかかりすぎるので、ここでソート
            if (stapro.Count > 0)
            {
                // Sorting by oldval puts stations in increasing order, so each difference below is
                // measured from the nearest lower station.
                Comparison<STAPRO> cmp = new Comparison<STAPRO>(StaCmp);
                stapro.Sort(cmp);
            }

            double oldsta = 0;

            for (int i = 0; i < stapro.Count; i++)
            {
                double sta = stapro[i].oldval;
                string dbstr = string.Empty;

                // The first station always gets 0 formatted, for example "0.000". Later ones get
                // the gap to the previous station: stations 0, 20 and 35.5 give "0.000", "20.000"
                // and "15.500". A gap within 0.0001 leaves the text empty, so duplicate stations
                // get blank labels.
                if (i == 0)
                {
                    dbstr = string.Format(acrxEntryPoint.dbstrForm, 0.0);
                }
                else
                {
                    if (Math.Abs(sta - oldsta) > 0.0001)
                    {
                        double db = sta - oldsta;
                        dbstr = string.Format(acrxEntryPoint.dbstrForm, db);
                    }
                }

                // Only stations between the converted start and end are drawn, but oldsta is still
                // updated for skipped ones. The first visible label therefore shows the distance
                // from a station that lies outside the view.
                if (sta >= pSta1 && sta <= pSta2)
                {
                    // The x position is the station's offset from the view start plus the band
                    // origin: with pSta1 = 100, sta = 120 and origin x = 500, the ticks and text
                    // go at x = 520.
                    Point3d ptTop = new Point3d(sta - pSta1 + realoriginBand.X,
                        txtMoveY + realoriginBand.Y,
                        0);
                    // The top tick runs from the band's top edge (txtMoveY) inward by
                    // BandTextOffset; pttop below does the same inward from the band's origin
                    // edge.
                    Point3d ptBottom = new Point3d(sta - pSta1 + realoriginBand.X,
                        txtMoveY - acrxEntryPoint.BandTextOffset + realoriginBand.Y,
                        0);

                    Point3d ptUpper = new Point3d(sta - pSta1 + realoriginBand.X,
                        0 + realoriginBand.Y,
                        0);
                    Point3d pttop = new Point3d(sta - pSta1 + realoriginBand.X,
                        + acrxEntryPoint.BandTextOffset + realoriginBand.Y,
                        0);

                    Line lineTop = new Line(ptTop, ptBottom);
                    Line lineUpper = new Line(ptUpper, pttop);

                    lineTop.ColorIndex = nr;
                    lineUpper.ColorIndex = nr;

                    // The text is centred halfway across the band height, turned 90 degrees (π/180
                    // × 90 radians) so it runs along the tick, and anchored MiddleCenter so it
                    // stays centred on the station line.
                    Point3d insertpt = new Point3d(sta - pSta1 + realoriginBand.X,
                        txtMoveY / 2 + realoriginBand.Y,
                        0);

                    MText mtext = new MText();
                    mtext.ColorIndex = nr;
                    mtext.Contents = dbstr;
                    mtext.Location = insertpt;
                    mtext.Rotation = (Math.PI / 180) * 90;
                    mtext.TextHeight =  acrxEntryPoint.bandtxtheight;
                    mtext.Attachment = AttachmentPoint.MiddleCenter;

                    lineTop.Layer = L;
                    lineUpper.Layer = L;
                    mtext.Layer = L;

                    // The entities are only drawn through the WorldDraw geometry for this display
                    // and are never added to the drawing database.
                    wd.Geometry.Draw(lineTop);
                    wd.Geometry.Draw(lineUpper);
                    wd.Geometry.Draw(mtext);
                    
                }
                // The previous station is always advanced, including for duplicates and
                // out-of-range stations, so each gap is measured from the immediately preceding
                // sorted entry.
                oldsta = sta;
            }
        }


        #endregion

    }
}
