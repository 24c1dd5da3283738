/*
 * Generic base that gives each builder type T one shared instance, created by a static field
 * initialiser. It also provides a helper that reads the text of an XAttribute passed as object.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using System.Xml.Linq;

namespace LandXmlInEx.Builder
{
    /// <summary>
    /// 利用するインスタンスはシングルトンで作成。
    /// </summary>
    public abstract class Builder<T> where T : Builder<T>, new()
    {
        /// <summary>
        /// シングルトンパターン。
        /// </summary>
        public static T Instance { get { return _instance; } }
        private static T _instance = new T();

        /// <summary>
        /// XAttributeが取得できない場合(nullの場合)は空文字列を返す。
        /// </summary>
        internal string getValue(object obj)
        {
            if (obj == null)
            {
                return "";
            }
            // Any non-null argument that is not an XAttribute makes this cast throw
            // InvalidCastException.
            return ((XAttribute)obj).Value;
        }
    }
}
