// Stand-in for Active Directory and ADSI: the directory itself, kept in directory.ldif in the working
// directory. Entries are read from that file, and a commit writes every entry back to it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using ActiveDs;

namespace System.DirectoryServices
{
   internal class LdifEntry
   {
      public string Dn;
      // Attribute names keep the case of the file and are matched without regard to case; the values
      // are typed as ADSI types them.
      public Dictionary<string, List<object>> Attributes =
         new Dictionary<string, List<object>>(StringComparer.OrdinalIgnoreCase);

      public string Parent
      {
         get
         {
            for (int i = 0; i < Dn.Length; i++)
            {
               if (Dn[i] == '\\') i++;
               else if (Dn[i] == ',') return Dn.Substring(i + 1);
            }
            return "";
         }
      }

      public string First(string name)
      {
         List<object> values;
         return Attributes.TryGetValue(name, out values) && values.Count > 0 ? Convert.ToString(values[0], CultureInfo.InvariantCulture) : null;
      }
   }

   internal class LdifDirectory
   {
      public const string FileName = "directory.ldif";
      private const string TimeFormat = "yyyyMMddHHmmss.0Z";
      private static readonly string[] IntegerAttributes = { "userAccountControl", "instanceType", "AllowLogon" };
      private static readonly string[] LargeIntegerAttributes = { "lockoutTime", "pwdLastSet" };
      private static readonly string[] TimeAttributes = { "whenCreated", "whenChanged" };
      private static readonly string[] BinaryAttributes = { "objectGUID", "objectSid" };

      public List<LdifEntry> Entries = new List<LdifEntry>();

      public static LdifDirectory Load()
      {
         return Parse(File.ReadAllText(FileName));
      }

      public void Save()
      {
         File.WriteAllText(FileName, ToString());
      }

      public LdifEntry Find(string dn)
      {
         return Entries.FirstOrDefault(e => string.Equals(e.Dn, dn, StringComparison.OrdinalIgnoreCase));
      }

      public static LdifDirectory Parse(string text)
      {
         var directory = new LdifDirectory();
         LdifEntry entry = null;
         var lines = new List<string>();
         // A line that starts with a space continues the one before it.
         foreach (string line in text.Replace("\r\n", "\n").Split('\n'))
         {
            if (line.StartsWith(" ") && lines.Count > 0) lines[lines.Count - 1] += line.Substring(1);
            else lines.Add(line);
         }
         foreach (string line in lines)
         {
            if (line.Trim().Length == 0) { entry = null; continue; }
            if (line.StartsWith("#")) continue;
            int colon = line.IndexOf(':');
            string name = line.Substring(0, colon);
            bool base64 = colon + 1 < line.Length && line[colon + 1] == ':';
            // Only content records and the "name: text" and "name:: base64" forms are read. A
            // "name:< URL" value keeps "< URL" as its text, and a changetype line becomes an
            // attribute.
            string value = line.Substring(colon + (base64 ? 2 : 1)).TrimStart(' ');
            if (entry == null)
            {
               if (!name.Equals("dn", StringComparison.OrdinalIgnoreCase)) continue; // version: 1
               entry = new LdifEntry { Dn = base64 ? Encoding.UTF8.GetString(Convert.FromBase64String(value)) : value };
               directory.Entries.Add(entry);
               continue;
            }
            List<object> values;
            if (!entry.Attributes.TryGetValue(name, out values)) entry.Attributes[name] = values = new List<object>();
            values.Add(base64 ? FromBase64(name, value) : Typed(name, value));
         }
         return directory;
      }

      private static bool Is(string[] names, string name)
      {
         return names.Contains(name, StringComparer.OrdinalIgnoreCase);
      }

      private static object FromBase64(string name, string value)
      {
         byte[] bytes = Convert.FromBase64String(value);
         return Is(BinaryAttributes, name) ? (object)bytes : Encoding.UTF8.GetString(bytes);
      }

      private static object Typed(string name, string value)
      {
         if (Is(IntegerAttributes, name)) return int.Parse(value, CultureInfo.InvariantCulture);
         if (Is(LargeIntegerAttributes, name)) return new LargeInteger(long.Parse(value, CultureInfo.InvariantCulture));
         if (Is(TimeAttributes, name))
            return DateTime.ParseExact(value, TimeFormat, CultureInfo.InvariantCulture,
               DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal);
         return value;
      }

      // The LDIF form of one value: "name: text", or "name:: base64" for bytes and for text that
      // LDIF can't carry plainly.
      private static string Line(string name, object value)
      {
         if (value is byte[]) return name + ":: " + Convert.ToBase64String((byte[])value);
         string text;
         if (value is LargeInteger) text = ((LargeInteger)value).Value.ToString(CultureInfo.InvariantCulture);
         else if (value is DateTime) text = ((DateTime)value).ToString(TimeFormat, CultureInfo.InvariantCulture);
         else text = Convert.ToString(value, CultureInfo.InvariantCulture);
         if (text.Length > 0 && (text[0] == ' ' || text[0] == ':' || text[0] == '<') || text.Any(c => c < ' ' || c > '~'))
            return name + ":: " + Convert.ToBase64String(Encoding.UTF8.GetBytes(text));
         return name + ": " + text;
      }

      internal static string Lines(string name, IEnumerable<object> values)
      {
         return string.Concat(values.Select(v => Line(name, v) + "\n"));
      }

      public override string ToString()
      {
         var text = new StringBuilder("version: 1\n");
         foreach (LdifEntry entry in Entries)
         {
            text.Append("\n").Append(Lines("dn", new object[] { entry.Dn }));
            foreach (var attribute in entry.Attributes) text.Append(Lines(attribute.Key, attribute.Value));
         }
         return text.ToString();
      }
   }
}
