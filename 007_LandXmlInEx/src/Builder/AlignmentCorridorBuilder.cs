/*
 * Holds a singleton builder with one helper that makes a name unique within a caller-owned list,
 * registering the returned name in that list so that a later call with the same name gets a
 * different result.
 */
using Autodesk.AutoCAD.DatabaseServices;
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId;

namespace LandXmlInEx.Builder
{
    class AlignmentCorridorBuilder:Builder<AlignmentCorridorBuilder>
    {
        private string CheckName(string name,List<string> nameList)
        {
            if (!nameList.Contains(name))
            {
                nameList.Add(name);
                return name;
            }

            // Example: with "A" and "A_1" already listed, "A_1" is tried and rejected, and then
            // "A_2" is returned and added. The match is case-sensitive.
            int i = 1;
            string newName;
            do
            {
                newName = $"{name}_{i}";
                i++;
            } while (nameList.Contains(newName));

            nameList.Add(newName);
            return newName;
        }
    }
}
