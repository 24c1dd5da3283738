/*
 * Hands out names CrossSect1, CrossSect2 and so on from a shared counter that each call raises
 * first.
 */
namespace LandXmlInEx
{
    public static class Contant
    {
        public const string DefaultCrossSectsName = "CrossSect";
        public static int nameCounter = 0;

        public static string GetCrossSectsName()
        {
            return DefaultCrossSectsName + (++nameCounter).ToString();
        }
    }
}
