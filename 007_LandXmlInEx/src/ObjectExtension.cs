/*
 * Copies an object by serializing it with XmlSerializer into memory and reading it back, so only
 * XML-serializable public state carries over.
 */
using System.IO;
using System.Xml.Serialization;

namespace LandXmlInEx;
public static class ObjectExtension
{
    public static T DeepClone<T>(this T src)
    {
        XmlSerializer _s = new XmlSerializer(typeof(T));
        using (MemoryStream _ms = new MemoryStream())
        {
            _s.Serialize(_ms, src);
            _ms.Seek(0, SeekOrigin.Begin);
            return (T)_s.Deserialize(_ms);
        }
    }
}
