/*
 * Keeps the shared state of an import run in one SingletonBase-derived object: created sites and
 * point groups, point lists, PI lists, the current alignment id, and three private name
 * registries. Initialize empties the registries and most collections, then reseeds the registries
 * from the working drawing. It must run before the GetUnique methods if their names are to avoid
 * what the drawing already holds. Each GetUnique method appends a parenthesised counter until the
 * name is free and then registers the result, so no name is returned twice before the next
 * Initialize.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Runtime.CompilerServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Exception = System.Exception;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using DBObject = Autodesk.AutoCAD.DatabaseServices.DBObject;
using ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId;
using Legacy.WPF;
using LandXmlInEx.Models;
using Autodesk.AutoCAD.Colors;

#pragma warning disable 1591, 618

namespace LandXmlInEx
{
    public class Stack : SingletonBase<Stack>
    {
        public Dictionary<string, VectorOfPoint> VectorsInSTA { get; set; } = new Dictionary<string, VectorOfPoint>();
        /// <summary>
        /// Point numbers collected per point group id through AddGroupPoint.
        /// </summary>
        public Dictionary<ObjectId, List<uint>> PointNumbersInPointGroup = new Dictionary<ObjectId, List<uint>>();
        public Dictionary<string, ObjectId> CreatedSites = new Dictionary<string, ObjectId>();
        public Dictionary<string, ObjectId> CreatedPointGroups = new Dictionary<string, ObjectId>();
        public Point3dCollection CgPoint_Locations = new Point3dCollection();
        public List<string> CgPoint_Names = new List<string>();
        public List<double> CgPoint_Elevations = new List<double>();
        public List<double> ProcessedStaList = new List<double>();
        public List<Point2d> LeftPnt = new List<Point2d>();    //左端
        public List<Point2d> RightPnt = new List<Point2d>();   //右端
        public List<PI> SpiralPiCollection = new List<PI>();
        public List<PI> AlignPiCollection = new List<PI>();
        /// <summary>
        /// Set by AlignmentDescriptionBuilder when it writes an alignment's description. Initialize
        /// does not reset it.
        /// </summary>
        public ObjectId AlignmentId;

        /// <summary>
        /// Names already taken. Initialize seeds them from the drawing, and the matching GetUnique
        /// method adds to them. Duplicates do no harm because the lists are only searched with Any.
        /// </summary>
        List<string> _siteNames = new List<string>();
        List<string> _pointGroupNames = new List<string>();
        List<string> _cgpointNames = new List<string>();


        /// <summary>
        /// Clears every collection except LeftPnt and RightPnt, then reads existing CogoPoint names
        /// from model space and site and point group names from the Civil document, so later
        /// names are made unique against the drawing.
        /// </summary>
        public void Initialize()
        {
            VectorsInSTA.Clear();
            PointNumbersInPointGroup.Clear();
            CreatedSites.Clear();
            CreatedPointGroups.Clear();
            CgPoint_Locations.Clear();
            CgPoint_Names.Clear();
            CgPoint_Elevations.Clear();
            SpiralPiCollection.Clear();
            AlignPiCollection.Clear();
            ProcessedStaList.Clear();
            _siteNames.Clear();
            _pointGroupNames.Clear();
            _cgpointNames.Clear();
            var db = HostApplicationServices.WorkingDatabase;
            // The transaction only reads and is never committed.
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var bt = tr.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                foreach (ObjectId id in tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead) as BlockTableRecord)
                {
                    using (DBObject obj = tr.GetObject(id, OpenMode.ForRead))
                    {
                        if (obj is Site)
                        {
                            _siteNames.Add((obj as Site).Name);
                        }
                        if (obj is CogoPoint)
                        {
                            _cgpointNames.Add((obj as CogoPoint).PointName);
                        }
                    }
                }
                // Sites and point groups are read from the Civil document's collections because
                // they are not model space entities.
                foreach (ObjectId id in CivilApplication.ActiveDocument.GetSiteIds())
                {
                    using (DBObject obj = tr.GetObject(id, OpenMode.ForRead))
                    {
                        if (obj is Site)
                        {
                            // A site found both here and in model space is listed twice, which
                            // changes nothing for the membership test.
                            _siteNames.Add((obj as Site).Name);
                        }
                    }
                }
                foreach (ObjectId id in CivilApplication.ActiveDocument.PointGroups)
                {
                    using (DBObject obj = tr.GetObject(id, OpenMode.ForRead))
                    {
                        if (obj is PointGroup)
                        {
                            _pointGroupNames.Add((obj as PointGroup).Name);
                        }
                    }
                }
            }
        }

        public void AddGroupPoint(ObjectId groupId, uint no)
        {
            // The list for a group is created on first use. Numbers are appended without a
            // duplicate check, so adding 5 twice to one group stores 5 twice.
            if (!PointNumbersInPointGroup.ContainsKey(groupId))
            {
                PointNumbersInPointGroup.Add(groupId, new List<uint>());
            }
            PointNumbersInPointGroup[groupId].Add(no);
            return;
        }

        public string GetUniqueSiteName(string originalName)
        {
            int i = 1;
            string name = originalName;
            // Names are compared ignoring case. Example: with "Site" and "site(1)" taken, "SITE"
            // is tried, then "SITE(1)", and "SITE(2)" is returned and registered. The counter
            // always suffixes the original name.
            while (_siteNames.Any(a => string.Compare(a, name, true) == 0))
            {
                name = $"{originalName}({i++})";
            }
            _siteNames.Add(name);
            return name;
        }
        public string GetUniquePointGroupName(string originalName)
        {
            int i = 1;
            string name = originalName;
            // Uses the same rule as GetUniqueSiteName, checked against the point group registry.
            while (_pointGroupNames.Any(a => string.Compare(a, name, true) == 0))
            {
                name = $"{originalName}({i++})";
            }
            _pointGroupNames.Add(name);
            return name;
        }
        public string GetUniquePointName(string originalName)
        {
            int i = 1;
            string name = originalName;
            // Uses the same rule, checked against CogoPoint names. A name is registered whether or
            // not the caller goes on to create the point.
            while (_cgpointNames.Any(a => string.Compare(a, name, true) == 0))
            {
                name = $"{originalName}({i++})";
            }
            _cgpointNames.Add(name);
            return name;
        }
    }
}
