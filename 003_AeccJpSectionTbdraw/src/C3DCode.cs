namespace AeccJpSectionTbdraw
{
    /// <summary>
    /// C3Dコード
    /// </summary>
    public class C3DCode
    {
        //------------------
        //＜コード＞
        //英語
        public const string c_Top = "Top";   //(0)ｻﾌﾞﾚｰﾝﾄｯﾌﾟﾎﾟｲﾝﾄ
        public const string c_BaseAxisOffset = "BaseAxisOffset";   //(1)ﾍﾞｰｽ軸位置
        public const string c_SH_In = "SH_In";   //(2)内側路肩
        public const string c_Lane = "Lane";   //(3)車線
        public const string c_Hinge_Fill = "Hinge_Fill";   //(4)ﾋﾝｼﾞﾎﾟｲﾝﾄ(ｻﾌﾞﾚ盛土)
        public const string c_Hinge_Cut = "Hinge_Cut";   //(5)ﾋﾝｼﾞﾎﾟｲﾝﾄ(ｻﾌﾞﾚ切土)
        public const string c_Bench_In = "Bench_In";   //(6)内側小段　　標準以外
        public const string c_Bench_In_Fill = "Bench_In_Fill";   //(7)内側小段　　盛土用
        public const string c_Bench_In_Cut = "Bench_In_Cut";   //(8)内側小段　　切土用
        public const string c_Bench_Out = "Bench_Out";   //(9)外側小段　　標準以外
        public const string c_Bench_Out_Fill = "Bench_Out_Fill";   //(10)外側小段　　盛土用
        public const string c_Bench_Out_Cut = "Bench_Out_Cut";   //(11)外側小段　　切土用
        /// <summary>
        /// Daylight codes mark the slope toe, with fill and cut kept as separate codes.
        /// </summary>
        public const string c_Daylight_Fill = "Daylight_Fill";   //(12)法尻ﾎﾟｲﾝﾄ(延伸ﾓｰｼｮﾝ PointDescription：盛土用)
        public const string c_Daylight_Cut = "Daylight_Cut";   //(13)法尻ﾎﾟｲﾝﾄ(延伸ﾓｰｼｮﾝ PointDescription：切土用)
        /// <summary>
        /// RW_In has no (n) index, unlike the other codes.
        /// </summary>
        public const string c_RW_In = "RW_In";
        //日本語
        public const string c_Top_JP = "トップ";   //(0)ｻﾌﾞﾚｰﾝﾄｯﾌﾟﾎﾟｲﾝﾄ
        public const string c_BaseAxisOffset_JP = "回転軸位置";   //(1)ﾍﾞｰｽ軸位置
        public const string c_SH_In_JP = "内側路肩";   //(2)内側路肩
        public const string c_Lane_JP = "車線";   //(3)車線
        public const string c_Hinge_Fill_JP = "法面開始ポイント_盛土";   //(4)ﾋﾝｼﾞﾎﾟｲﾝﾄ(ｻﾌﾞﾚ盛土)
        public const string c_Hinge_Cut_JP = "法面開始ポイント_切土";   //(5)ﾋﾝｼﾞﾎﾟｲﾝﾄ(ｻﾌﾞﾚ切土)
        public const string c_Bench_In_JP = "小段_内側";   //(6)内側小段　　標準以外
        public const string c_Bench_In_Fill_JP = "小段_内側_盛土";   //(7)内側小段　　盛土用
        public const string c_Bench_In_Cut_JP = "小段_内側_切土";   //(8)内側小段　　切土用
        public const string c_Bench_Out_JP = "小段_外側";   //(9)外側小段　　標準以外
        public const string c_Bench_Out_Fill_JP = "小段_外側_盛土";   //(10)外側小段　　盛土用
        public const string c_Bench_Out_Cut_JP = "小段_外側_切土";   //(11)外側小段　　切土用
        public const string c_Daylight_Fill_JP = "法面_盛土";   //(12)法尻ﾎﾟｲﾝﾄ(延伸ﾓｰｼｮﾝ PointDescription：盛土用)
        public const string c_Daylight_Cut_JP = "法面_切土";   //(13)法尻ﾎﾟｲﾝﾄ(延伸ﾓｰｼｮﾝ PointDescription：切土用)
        /// <summary>
        /// Pairs with c_RW_In and, like it, carries no (n) index.
        /// </summary>
        public const string c_RW_In_JP = "擁壁_内側";
    }
}
