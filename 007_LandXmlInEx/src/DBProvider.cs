using Autodesk.AutoCAD.DatabaseServices;
using System;

namespace LandXmlInEx
{
    /// <summary>
    /// Gives the working database's block table, opened for read, and model space, opened for
    /// write, inside a transaction the caller owns.
    /// </summary>
    public class DBProvider : IDisposable
    {
        public Database Database { get; set; }
        public Transaction Transaction { get; set; }

        private BlockTable bt;
        private BlockTableRecord btr;

        public BlockTable BlockTable { get { return bt; } }
        public BlockTableRecord BlockTableRecord { get { return btr; } }

        public DBProvider(Transaction tr)
        {
            // Always the working database, not the database the transaction came from.
            Database db = HostApplicationServices.WorkingDatabase;
            Database = db;
            Transaction = tr;

            bt = tr.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
            // Model space is opened ForWrite, as the cross-section builders append entities to it.
            btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
        }

        /// <summary>
        /// Disposes only the two opened records; the transaction stays open for the caller to
        /// commit or abort.
        /// </summary>
        public void Dispose()
        {
            bt.Dispose();
            btr.Dispose();
        }
    }
}
