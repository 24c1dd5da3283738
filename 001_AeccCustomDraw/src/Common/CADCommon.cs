using System;
using System.Runtime.InteropServices;
using System.Text;

using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;

namespace AeccCustomDraw.Common
{
    public partial class CADCommon
    {
        const string StyleNameStandard = "Standard";

        /// <summary>
        /// Entry points are bound by their mangled native names, so they must match the exported
        /// signatures exactly. The angle is written into str, a buffer of size characters.
        /// </summary>
        [DllImport("accore.dll", EntryPoint = "?acdbAngToS@@YAHNHHPEA_W_K@Z", ExactSpelling = true, CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern PromptStatus AcdbAngToS(double v,  int unit, int prec, StringBuilder str, ulong size);

        [DllImport("acdb25.dll", EntryPoint = "?fromAcDbTextStyle@@YA?AW4ErrorStatus@Acad@@AEAVAcGiTextStyle@@PEB_W@Z", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern ErrorStatus FromAcDbTextStyle(System.IntPtr style, string styleName);
    }
}
