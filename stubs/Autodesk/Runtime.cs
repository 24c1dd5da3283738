// Plain stand-in of the CAD host's API: command registration, extension entry point, errors.
using System;

namespace Autodesk.AutoCAD.Runtime
{
    [Flags]
    public enum CommandFlags { Modal = 0, Transparent = 1, UsePickSet = 2, Redraw = 4, Session = 0x200000 }

    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public partial class CommandMethodAttribute : Attribute
    {
        public CommandMethodAttribute(string globalName) { GlobalName = globalName; }
        public CommandMethodAttribute(string globalName, CommandFlags flags) : this(globalName) { Flags = flags; }
        public CommandMethodAttribute(string groupName, string globalName, CommandFlags flags) : this(globalName) { GroupName = groupName; Flags = flags; }
        /// <summary>
        /// The localized name id is accepted but dropped here, where the host keeps it as
        /// LocalizedNameId.
        /// </summary>
        public CommandMethodAttribute(string groupName, string globalName, string localizedNameId, CommandFlags flags) : this(groupName, globalName, flags) { }
        public string GlobalName { get; }
        public string GroupName { get; }
        public CommandFlags Flags { get; }
    }

    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public class CommandClassAttribute : Attribute
    {
        public CommandClassAttribute(Type type) { Type = type; }
        public Type Type { get; }
    }

    [AttributeUsage(AttributeTargets.Assembly)]
    public class ExtensionApplicationAttribute : Attribute
    {
        public ExtensionApplicationAttribute(Type type) { Type = type; }
        public Type Type { get; }
    }

    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }

    public enum ErrorStatus { OK = 0, NotApplicable, InvalidInput, KeyNotFound, NullObjectId, WasErased, DuplicateKey, NotOpenForWrite, InvalidIndex, DuplicateRecordName, NotOpenForRead, NotTopTransaction }

    public partial class Exception : System.Exception
    {
        public Exception() { }
        /// <summary>
        /// The message is the bare status name, without the leading e that the host's messages
        /// carry.
        /// </summary>
        public Exception(ErrorStatus errorStatus) : base(errorStatus.ToString()) { ErrorStatus = errorStatus; }
        public Exception(ErrorStatus errorStatus, string message) : base(message) { ErrorStatus = errorStatus; }
        public ErrorStatus ErrorStatus { get; }
    }

    /// <summary>The run-time class of a database object: its .NET type.</summary>
    public partial class RXClass
    {
        private RXClass(Type type) { Type = type; }
        public Type Type { get; }
        /// <summary>
        /// Gives the .NET type name in this stub, where the host gives the ObjectARX class name
        /// such as AcDbLine.
        /// </summary>
        public string Name => Type.Name;
        public string DxfName => Type.Name.ToUpperInvariant();
        public static RXClass GetClass(Type type) => new RXClass(type);
        public bool IsDerivedFrom(RXClass other) => other.Type.IsAssignableFrom(Type);
        public override bool Equals(object obj) => obj is RXClass c && c.Type == Type;
        public override int GetHashCode() => Type.GetHashCode();
        public static bool operator ==(RXClass a, RXClass b) => Equals(a, b);
        public static bool operator !=(RXClass a, RXClass b) => !Equals(a, b);
    }
}
