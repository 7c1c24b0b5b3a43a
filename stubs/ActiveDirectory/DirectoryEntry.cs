// Stand-in for Active Directory and ADSI: a DirectoryEntry bound by its ADsPath (LDAP://[server/]DN) to an
// entry of directory.ldif. Its property cache is read on first use, and CommitChanges writes it back.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.AccessControl;

namespace System.DirectoryServices
{
   [Flags]
   public enum AuthenticationTypes
   {
      FastBind = 0x20
   }

   /// <summary>
   /// Unlike the real class, which is a disposable Component, this one has no Dispose.
   /// </summary>
   public class DirectoryEntry
   {
      private PropertyCollection properties;
      private ActiveDirectorySecurity security;

      public DirectoryEntry(string path)
      {
         Path = path;
         Options = new DirectoryEntryConfiguration();
      }

      public DirectoryEntryConfiguration Options { get; private set; }

      // The descriptor holds the parts that Options.SecurityMasks asks for when it is first read.
      public ActiveDirectorySecurity ObjectSecurity
      {
         get
         {
            if (security == null)
            {
               security = new ActiveDirectorySecurity();
               security.Load(Bind(LdifDirectory.Load()).First("nTSecurityDescriptor") ?? "", Options.Sections);
            }
            return security;
         }
      }

      public string Path { get; set; }

      /// <summary>
      /// Only stored: binding ignores it here, whereas a real FastBind skips the objectClass query.
      /// </summary>
      public AuthenticationTypes AuthenticationType { get; set; }

      // The server part of the path, with its slash, or "".
      internal string Server
      {
         get
         {
            string rest = Path.Substring("LDAP://".Length);
            int slash = rest.IndexOf('/');
            return slash < 0 ? "" : rest.Substring(0, slash + 1);
         }
      }

      internal string Dn
      {
         get { return Path.Substring("LDAP://".Length + Server.Length); }
      }

      internal LdifEntry Bind(LdifDirectory directory)
      {
         LdifEntry entry = directory.Find(Dn);
         if (entry == null)
            throw new COMException("There is no such object on the server.", unchecked((int)0x80072030));
         return entry;
      }

      public PropertyCollection Properties
      {
         get
         {
            if (properties == null) properties = new PropertyCollection(Bind(LdifDirectory.Load()).Attributes);
            return properties;
         }
      }

      /// <summary>
      /// A new AdsUser comes back on every read, whatever the entry's objectClass, while the real
      /// property returns the bound ADSI COM object.
      /// </summary>
      public object NativeObject
      {
         get { return new AdsUser(this); }
      }

      // ADSI names its properties and methods without regard to case.
      private object Call(string name, BindingFlags flags, object[] args)
      {
         return typeof(AdsUser).InvokeMember(name, flags | BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase,
            null, NativeObject, args);
      }

      public object Invoke(string methodName, params object[] args)
      {
         return Call(methodName, BindingFlags.InvokeMethod, args);
      }

      public object InvokeGet(string propertyName)
      {
         return Call(propertyName, BindingFlags.GetProperty, null);
      }

      public void InvokeSet(string propertyName, params object[] args)
      {
         Call(propertyName, BindingFlags.SetProperty, args);
      }

      public void CommitChanges()
      {
         LdifDirectory directory = LdifDirectory.Load();
         LdifEntry entry = Bind(directory);
         // The whole cached set replaces the stored attributes, so an edit of directory.ldif made
         // after Properties was read is undone. The real CommitChanges writes only the modified
         // properties.
         if (properties != null) entry.Attributes = properties.ToAttributes();
         if (security != null)
         {
            // The parts this descriptor holds replace those stored; the others stay as they were.
            var stored = new ActiveDirectorySecurity();
            stored.Load(entry.First("nTSecurityDescriptor") ?? "", AccessControlSections.All);
            stored.Load(security.GetSecurityDescriptorSddlForm(Options.Sections), Options.Sections);
            entry.Attributes["nTSecurityDescriptor"] = new List<object> { stored.GetSecurityDescriptorSddlForm(AccessControlSections.All) };
         }
         directory.Save();
      }
   }

   public class PropertyCollection
   {
      private readonly Dictionary<string, PropertyValueCollection> values =
         new Dictionary<string, PropertyValueCollection>(StringComparer.OrdinalIgnoreCase);

      internal PropertyCollection(Dictionary<string, List<object>> attributes)
      {
         foreach (var attribute in attributes) values[attribute.Key] = new PropertyValueCollection(attribute.Value);
      }

      public PropertyValueCollection this[string propertyName]
      {
         get
         {
            PropertyValueCollection collection;
            if (!values.TryGetValue(propertyName, out collection))
               values[propertyName] = collection = new PropertyValueCollection(new List<object>());
            return collection;
         }
      }

      internal Dictionary<string, List<object>> ToAttributes()
      {
         return values.Where(v => v.Value.Values.Count > 0)
            .ToDictionary(v => v.Key, v => new List<object>(v.Value.Values), StringComparer.OrdinalIgnoreCase);
      }
   }

   /// <summary>
   /// Unlike the real collection, this one offers no Count and no index.
   /// </summary>
   public class PropertyValueCollection : IEnumerable
   {
      internal readonly List<object> Values;

      internal PropertyValueCollection(IEnumerable<object> values)
      {
         Values = new List<object>(values);
      }

      // No value gives null, one value the value itself, several an object[].
      public object Value
      {
         get { return Values.Count == 0 ? null : Values.Count == 1 ? Values[0] : Values.ToArray(); }
         set
         {
            Values.Clear();
            if (value is object[]) Values.AddRange((object[])value);
            else if (value != null) Values.Add(value);
         }
      }

      public int Add(object value)
      {
         Values.Add(value);
         return Values.Count - 1;
      }

      public void AddRange(object[] value)
      {
         Values.AddRange(value);
      }

      public bool Contains(object value)
      {
         return Values.Contains(value);
      }

      public void Insert(int index, object value)
      {
         Values.Insert(index, value);
      }

      public void Remove(object value)
      {
         Values.Remove(value);
      }

      public IEnumerator GetEnumerator()
      {
         return Values.GetEnumerator();
      }
   }
}
