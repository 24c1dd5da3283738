// Plain stand-in of the CAD host's API: overrules and the world-draw graphics they draw with. WorldGeometry
// records what is drawn; Overrule.Regen has the overrules registered for their classes draw the model-space
// entities, as the host's REGEN does, and gives back what was drawn.
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.GraphicsInterface;

namespace Autodesk.AutoCAD.Runtime
{
    public partial class RXObject
    {
        public static RXClass GetClass(System.Type type) => RXClass.GetClass(type);
    }

    public partial class Overrule : RXObject
    {
        private static readonly List<KeyValuePair<RXClass, Overrule>> registered = new List<KeyValuePair<RXClass, Overrule>>();

        /// <summary>Whether registered overrules are called at all.</summary>
        public static bool Overruling { get; set; }

        /// <summary>Registers the overrule for objects of the class (and classes derived from it); ahead of the others when asked.</summary>
        public static void AddOverrule(RXClass targetClass, Overrule overrule, bool addAtHead)
        {
            var entry = new KeyValuePair<RXClass, Overrule>(targetClass, overrule);
            if (addAtHead) registered.Insert(0, entry); else registered.Add(entry);
        }

        public static void RemoveOverrule(RXClass targetClass, Overrule overrule) =>
            registered.RemoveAll(e => e.Key == targetClass && e.Value == overrule);

        /// <summary>The overrules registered for the class, first to last.</summary>
        public static IEnumerable<Overrule> For(RXClass cls) =>
            registered.Where(e => cls.IsDerivedFrom(e.Key)).Select(e => e.Value).ToList();

        /// <summary>Asks the first drawable overrule of each model-space entity's class to draw it (while
        /// overruling is on); returns what was drawn, in order.</summary>
        public static List<Drawable> Regen(Database db)
        {
            var wd = new WorldDraw();
            var ms = (BlockTableRecord)db.CurrentSpaceId.GetObject(OpenMode.ForRead);
            foreach (var id in ms)
            {
                var ent = (Entity)id.GetObject(OpenMode.ForRead);
                var overrule = Overruling ? For(RXClass.GetClass(ent.GetType())).OfType<DrawableOverrule>().FirstOrDefault() : null;
                overrule?.WorldDraw(ent, wd);
            }
            return wd.Geometry.Drawn;
        }
    }
}

namespace Autodesk.AutoCAD.GraphicsInterface
{
    /// <summary>Anything that can draw itself; by itself it draws as one whole primitive.</summary>
    public abstract partial class Drawable : Runtime.RXObject
    {
        public virtual bool WorldDraw(WorldDraw wd) => wd.Geometry.Draw(this);
    }

    public partial class DrawableOverrule : Runtime.Overrule
    {
        /// <summary>The default draws the object as it draws itself.</summary>
        public virtual bool WorldDraw(Drawable drawable, WorldDraw wd) => drawable.WorldDraw(wd);
    }

    public partial class WorldDraw
    {
        public WorldGeometry Geometry { get; } = new WorldGeometry();
    }

    public partial class WorldGeometry
    {
        /// <summary>Everything drawn, in order.</summary>
        public List<Drawable> Drawn { get; } = new List<Drawable>();
        public bool Draw(Drawable value)
        {
            Drawn.Add(value);
            return true;
        }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class DBObject : Drawable { }
}
