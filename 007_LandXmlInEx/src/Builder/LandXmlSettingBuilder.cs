/*
 * Writes the author and company values into the active Civil document's LandXML export
 * identification settings. Identification output is switched on when either value is given, and
 * each field whose value is null is set to an empty string.
 */
using Autodesk.Civil.ApplicationServices;
using LandXmlInEx.Import;
using Legacy.WPF;

namespace LandXmlInEx.Builder;

public class LandXmlSettingBuilder : Builder<LandXmlSettingBuilder>
{
    public void Build(DBProvider provider,
        object author,
        object campany)
    {
        var doc = CivilApplication.ActiveDocument;

        // This only ever sets the flag to true, so when both values are null the flag keeps
        // whatever value the document already had.
        if (author != null || campany != null)
            doc.Settings.LandXMLSettings.Export
                .Identification.WriteIdentificationElements = true;
        if (author != null)
            doc.Settings.LandXMLSettings.Export
                .Identification.Creator = getValue(author);
        else
            doc.Settings.LandXMLSettings.Export
                .Identification.Creator = "";
        if (campany != null)
            doc.Settings.LandXMLSettings.Export
                .Identification.Company = getValue(campany);
        else
            doc.Settings.LandXMLSettings.Export
                .Identification.Company = "";
    }
}
