// Stand-in for PowerShell's PSObject (System.Management.Automation): a result object whose members are its
// base object's public properties plus the note properties added to it.
using System.Collections.Generic;
using System.Linq;

namespace System.Management.Automation
{
    public class PSObject
    {
        public PSObject() : this(null) { }

        public PSObject(object obj)
        {
            BaseObject = obj;
            Members = new PSMemberInfoCollection<PSMemberInfo>(this);
            Properties = new PSMemberInfoCollection<PSPropertyInfo>(this);
        }

        public object BaseObject { get; }
        public PSMemberInfoCollection<PSMemberInfo> Members { get; }
        public PSMemberInfoCollection<PSPropertyInfo> Properties { get; }

        internal readonly Dictionary<string, PSPropertyInfo> Notes = new Dictionary<string, PSPropertyInfo>(StringComparer.OrdinalIgnoreCase);

        internal PSPropertyInfo Find(string name)
        {
            if (Notes.TryGetValue(name, out var note)) return note;
            // Base-object properties are matched case-sensitively here, unlike PowerShell, whose
            // member lookup ignores case.
            var prop = BaseObject?.GetType().GetProperty(name);
            return prop == null ? null : new PSNoteProperty(prop.Name, prop.GetValue(BaseObject, null));
        }

        public override string ToString() => BaseObject?.ToString() ?? string.Join("; ", Notes.Values.Select(n => n.Name + "=" + n.Value));
    }

    public class PSMemberInfoCollection<T> where T : PSMemberInfo
    {
        private readonly PSObject owner;
        internal PSMemberInfoCollection(PSObject owner) { this.owner = owner; }

        public T this[string name] => owner.Find(name) as T;

        /// <summary>
        /// Adding a name that is already present replaces it in this stub, unlike PowerShell, which
        /// throws.
        /// </summary>
        public void Add(T member) => owner.Notes[member.Name] = (PSPropertyInfo)(PSMemberInfo)member;
    }

    public abstract class PSMemberInfo
    {
        public string Name { get; protected set; }
        public abstract object Value { get; set; }
    }

    public abstract class PSPropertyInfo : PSMemberInfo { }

    public class PSNoteProperty : PSPropertyInfo
    {
        public PSNoteProperty(string name, object value) { Name = name; Value = value; }
        public override object Value { get; set; }
    }
}
