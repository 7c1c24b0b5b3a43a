// Stand-in for Active Directory and ADSI: a DirectorySearcher over directory.ldif, with the filter, scope,
// tombstone, sort with virtual list view, and DirSync that the samples use.
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using ActiveDs;

namespace System.DirectoryServices
{
   public enum SearchScope
   {
      Base = 0,
      OneLevel = 1,
      Subtree = 2
   }

   public enum SortDirection
   {
      Ascending = 0,
      Descending = 1
   }

   public class SortOption
   {
      public SortOption(string propertyName, SortDirection direction)
      {
         PropertyName = propertyName;
         Direction = direction;
      }

      public string PropertyName { get; set; }
      public SortDirection Direction { get; set; }
   }

   /// <summary>
   /// Offset, ApproximateTotal and a context are absent, and FindAll never writes back to this
   /// object, unlike the real searcher, which updates them from the server's response.
   /// </summary>
   public class DirectoryVirtualListView
   {
      public int BeforeCount { get; set; }
      public int AfterCount { get; set; }
      public string Target { get; set; }
   }

   [Flags]
   public enum DirectorySynchronizationOptions : long
   {
      ObjectSecurity = 0x1
   }

   /// <summary>
   /// The cookie is the directory as the last search saw it, in LDIF form: the next search with it
   /// returns the objects that differ from it, with only the attributes that differ, so a change made
   /// through CommitChanges and an edit of directory.ldif both show.
   /// </summary>
   public class DirectorySynchronization
   {
      private byte[] cookie;

      public DirectorySynchronization() : this(new byte[0])
      {
      }

      public DirectorySynchronization(byte[] cookie)
      {
         this.cookie = (byte[])cookie.Clone();
      }

      public DirectorySynchronizationOptions Option { get; set; }

      public byte[] GetDirectorySynchronizationCookie()
      {
         return (byte[])cookie.Clone();
      }

      internal LdifDirectory Seen
      {
         get { return cookie.Length == 0 ? null : LdifDirectory.Parse(Encoding.UTF8.GetString(cookie)); }
         set { cookie = Encoding.UTF8.GetBytes(value.ToString()); }
      }
   }

   /// <summary>
   /// The real searcher is a disposable Component and also has FindOne; this one has neither.
   /// </summary>
   public class DirectorySearcher
   {
      // These come back on every DirSync row, changed or not.
      private static readonly string[] AlwaysSynchronized = { "objectGUID", "instanceType", "distinguishedName" };
      private readonly DirectoryEntry searchRoot;

      public DirectorySearcher(DirectoryEntry searchRoot)
      {
         this.searchRoot = searchRoot;
         Filter = "(objectClass=*)";
         SearchScope = SearchScope.Subtree;
         PropertiesToLoad = new StringCollection();
      }

      public string Filter { get; set; }
      public SearchScope SearchScope { get; set; }
      public StringCollection PropertiesToLoad { get; private set; }
      public bool Tombstone { get; set; }
      public SortOption Sort { get; set; }
      public DirectoryVirtualListView VirtualListView { get; set; }
      public DirectorySynchronization DirectorySynchronization { get; set; }

      public SearchResultCollection FindAll()
      {
         LdifDirectory directory = LdifDirectory.Load();
         LdifEntry root = searchRoot.Bind(directory);
         List<LdifEntry> found = directory.Entries
            .Where(e => InScope(e, root) && (Tombstone || e.First("isDeleted") != "TRUE") && Matches(e))
            .ToList();

         if (Sort != null && Sort.PropertyName != null)
         {
            int direction = Sort.Direction == SortDirection.Descending ? -1 : 1;
            Comparison<string> compare = (a, b) => direction * string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
            found.Sort((a, b) => compare(a.First(Sort.PropertyName), b.First(Sort.PropertyName)));
            // A VirtualListView without Sort is ignored here and every found entry comes back,
            // while Active Directory rejects a VLV request that has no sort control.
            if (VirtualListView != null)
            {
               // The page is the first entry at or after the target, with BeforeCount entries before
               // it and AfterCount after it.
               int target = found.FindIndex(e => compare(e.First(Sort.PropertyName), VirtualListView.Target) >= 0);
               if (target < 0) target = found.Count;
               int from = Math.Max(0, target - VirtualListView.BeforeCount);
               found = found.Skip(from).Take(target + VirtualListView.AfterCount + 1 - from).ToList();
            }
         }

         var results = new List<SearchResult>();
         LdifDirectory seen = DirectorySynchronization == null ? null : DirectorySynchronization.Seen;
         foreach (LdifEntry entry in found)
         {
            var attributes = new Dictionary<string, List<object>>(entry.Attributes, StringComparer.OrdinalIgnoreCase);
            LdifEntry before = seen == null ? null : seen.Find(entry.Dn);
            if (before != null)
            {
               // Only what changed since the cookie: attributes added or altered, and removed ones
               // with no values.
               foreach (string name in before.Attributes.Keys.Where(n => !attributes.ContainsKey(n)))
                  attributes[name] = new List<object>();
               foreach (string name in attributes.Keys.ToList())
               {
                  List<object> old;
                  if (!AlwaysSynchronized.Contains(name, StringComparer.OrdinalIgnoreCase) &&
                     before.Attributes.TryGetValue(name, out old) &&
                     LdifDirectory.Lines(name, old) == LdifDirectory.Lines(name, attributes[name]))
                     attributes.Remove(name);
               }
               if (attributes.Keys.All(n => AlwaysSynchronized.Contains(n, StringComparer.OrdinalIgnoreCase))) continue;
            }
            if (PropertiesToLoad.Count > 0)
               attributes = attributes.Where(a => PropertiesToLoad.Cast<string>().Contains(a.Key, StringComparer.OrdinalIgnoreCase))
                  .ToDictionary(a => a.Key, a => a.Value);
            results.Add(new SearchResult("LDAP://" + searchRoot.Server + entry.Dn, attributes));
         }
         if (DirectorySynchronization != null) DirectorySynchronization.Seen = directory;
         return new SearchResultCollection(results);
      }

      private bool InScope(LdifEntry entry, LdifEntry root)
      {
         switch (SearchScope)
         {
            case SearchScope.Base:
               return entry == root;
            case SearchScope.OneLevel:
               return string.Equals(entry.Parent, root.Dn, StringComparison.OrdinalIgnoreCase);
            default:
               return entry == root || entry.Dn.EndsWith("," + root.Dn, StringComparison.OrdinalIgnoreCase);
         }
      }

      // One comparison, attribute=value, with or without parentheses; * matches any run of characters.
      private bool Matches(LdifEntry entry)
      {
         string filter = Filter.Trim();
         if (filter.StartsWith("(") && filter.EndsWith(")")) filter = filter.Substring(1, filter.Length - 2);
         // An &, |, ! or >= filter matches nothing here, since text such as "&(a" becomes the
         // attribute name, and a filter with no = throws ArgumentOutOfRangeException. The real
         // searcher evaluates the full LDAP filter grammar.
         int equals = filter.IndexOf('=');
         List<object> values;
         if (!entry.Attributes.TryGetValue(filter.Substring(0, equals).Trim(), out values)) return false;
         var pattern = new Regex("^" + Regex.Escape(filter.Substring(equals + 1)).Replace(@"\*", ".*") + "$", RegexOptions.IgnoreCase);
         return values.Any(v => pattern.IsMatch(Convert.ToString(v)));
      }
   }

   public class SearchResultCollection : ReadOnlyCollectionBase, IDisposable
   {
      internal SearchResultCollection(List<SearchResult> results)
      {
         InnerList.AddRange(results);
      }

      /// <summary>
      /// Empty, because there is no search handle, whereas the real Dispose frees the unmanaged
      /// ADSI search.
      /// </summary>
      public void Dispose()
      {
      }
   }

   public class SearchResult
   {
      internal SearchResult(string path, Dictionary<string, List<object>> attributes)
      {
         Path = path;
         Properties = new ResultPropertyCollection();
         // ADSI gives the names in lower case, large integers as Int64, and adds the ADsPath.
         foreach (var attribute in attributes)
            Properties.Add(attribute.Key.ToLowerInvariant(),
               attribute.Value.Select(v => v is LargeInteger ? ((LargeInteger)v).Value : v).ToList());
         Properties.Add("adspath", new List<object> { path });
      }

      public string Path { get; private set; }
      public ResultPropertyCollection Properties { get; private set; }
   }

   /// <summary>
   /// Unlike the real dictionary-based collection, this one has no Contains, Count or Values.
   /// </summary>
   public class ResultPropertyCollection
   {
      private readonly Dictionary<string, ResultPropertyValueCollection> values =
         new Dictionary<string, ResultPropertyValueCollection>(StringComparer.OrdinalIgnoreCase);

      internal void Add(string name, List<object> list)
      {
         values[name] = new ResultPropertyValueCollection(list);
      }

      public ResultPropertyValueCollection this[string name]
      {
         get
         {
            ResultPropertyValueCollection collection;
            return values.TryGetValue(name, out collection) ? collection : new ResultPropertyValueCollection(new List<object>());
         }
      }

      public ICollection PropertyNames
      {
         get { return values.Keys; }
      }
   }

   public class ResultPropertyValueCollection : ReadOnlyCollectionBase
   {
      internal ResultPropertyValueCollection(List<object> values)
      {
         InnerList.AddRange(values);
      }

      public object this[int index]
      {
         get { return InnerList[index]; }
      }
   }
}
