/*
 * Pairs an object's ObjectId with the name shown in a selection list.
 */
using Autodesk.AutoCAD.DatabaseServices;

namespace AlignmentCalc._Windows
{
    public class IdName
    {
        public ObjectId Id { get; set; }
        public string Name { get; set; } = null!;
    }
}
