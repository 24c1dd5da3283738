/*
 * Holds constant strings that are concatenated into versioned application identifiers, a data
 * provider name, and a registry key path built from the two version strings.
 */
namespace AeccJpSectionTbdraw
{
    /// <summary>
    /// C3D共通
    /// </summary>
    public class C3DCommon
    {
        //------------------
        //＜バージョン等＞
        //R26.0,ACAD-A100
        public const string c_sCurVer1 = "R26.0";
        public const string c_sCurVer2 = "ACAD-A100";
        /// <summary>
        /// Appended to both application identifiers below, so changing it changes both together.
        /// </summary>
        private const string c_sVer = ".13.9";
        public const string c_sAeccApp = "AeccXUiLand.AeccApplication" + c_sVer;
        public const string c_sAeccRwApp = "AeccXUiRoadway.AeccRoadwayApplication" + c_sVer;
        public const string SDFProviderName = "OSGeo.SDF.4.2";

        /// <summary>
        /// Joins the two version strings with backslashes and appends ":411" after the second.
        /// </summary>
        public const string c_sMapRegKey = "SOFTWARE\\AUTODESK\\AUTOCAD\\" + c_sCurVer1 + "\\" + c_sCurVer2 + ":411";
    }
}
