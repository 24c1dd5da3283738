/*
 * Immutable description of one property to define: its name, description and AEC property data
 * type. The get-only properties are set once by the constructor and cannot change afterwards.
 */
using Autodesk.Aec.PropertyData;

namespace LandXmlInEx.Models
{
    internal class PropertyDefinitionModel
    {
        public string Name { get; }

        public string Description { get; }

        public Autodesk.Aec.PropertyData.DataType PropertyDataType { get; }

        public PropertyDefinitionModel(string name, string description, DataType propertyDataType)
        {
            Name=name;
            Description=description;
            PropertyDataType=propertyDataType;
        }
    }
}
