/*
 * Creates a Civil site in the active document and records its id for later lookup. The base name
 * is the given name, or "CrossSect" when it is null, and Stack.Instance.GetUniqueSiteName turns it
 * into the site's name. The site description gets two labelled lines holding the project phase and
 * the referenced profile alignment values.
 */
using Autodesk.Civil.ApplicationServices;
using LandXmlInEx.Import;
using Legacy.WPF;

namespace LandXmlInEx.Builder;

public class SiteBuilder : Builder<SiteBuilder>
{
    public void Build(DBProvider provider, object name, object projectPhase, object profAlignRefs)
    {
        var siteBaseName = name == null ? "CrossSect" : getValue(name);
        var longDesc = $"事業段階 = {getValue(projectPhase)}\r\n参照縦断線形 = {getValue(profAlignRefs)}";

        var doc = CivilApplication.ActiveDocument;

        var siteName = Stack.Instance.GetUniqueSiteName(siteBaseName);

        var siteId = Autodesk.Civil.DatabaseServices.Site.Create(doc, siteName);
        using (var site = provider.Transaction.GetObject(siteId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as
                   Autodesk.Civil.DatabaseServices.Site)
        {
            site.Description = longDesc;
        }

        // The map is keyed by base name, so only the first site built for a base name is recorded;
        // later sites with that base name exist in the drawing but not in the map.
        if (!Stack.Instance.CreatedSites.ContainsKey(siteBaseName))
            Stack.Instance.CreatedSites.Add(siteBaseName, siteId);
    }
}
