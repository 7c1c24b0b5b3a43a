/*
 * Runs one directory sample chosen by the first argument, passing it a DirectoryEntry bound to the
 * ADsPath in the second argument. Each sample is a static routine on another class, and only
 * dirsyncchanges has its result printed here. Repeat is a separate helper for building repeated
 * text.
 */
using System;
using System.DirectoryServices;
using System.Security.Principal;

namespace elmeRex
{
   /// <summary>
   /// Runs one sample on the directory object named by its ADsPath: elmeRex &lt;sample&gt; &lt;ADsPath&gt;.
   /// </summary>
   class Program
   {
      public static void Main(string[] args)
      {
         // With fewer than two arguments no entry is built and the switch gets null. Even a lone
         // sample name then falls to the usage text instead of reaching a sample with a null
         // entry.
         DirectoryEntry de = args.Length < 2 ? null : new DirectoryEntry(args[1]);
         switch (args.Length < 2 ? null : args[0])
         {
         case "dirsync":
            DirSynch.DirSyncSnapShot(de);
            break;
         case "dirsyncchanges":
            Console.WriteLine(DirSynch.DirSyncChanges(de));
            break;
         case "invokeget":
            InvokeMethods.InvokeGetExp(de);
            break;
         case "invokeset":
            InvokeMethods.InvokeSetExp(de);
            break;
         case "readacl":
            ADSecurity.ADSReadACLsExp(de, de.ObjectSecurity);
            break;
         case "readace":
            deConfig.GetSACL(de);
            // Both rule lists include explicit and inherited rules, with trustees given as SIDs.
            // The access rules print before the audit rules.
            ADSecurity.ADSReadACEsExp(de.ObjectSecurity.GetAccessRules(true, true, typeof(SecurityIdentifier)));
            ADSecurity.ADSReadACEsExp(de.ObjectSecurity.GetAuditRules(true, true, typeof(SecurityIdentifier)));
            break;
         case "writeacl":
            deConfig.GetSACL(de);
            ADSecurity.DSWriteACLsExp(de, de.ObjectSecurity);
            break;
         case "writeace":
            ADSecurity.DSWriteACEsExp(de, de.ObjectSecurity);
            break;
         case "tombstone":
            TombStoneSrch.deletedObjs(de);
            break;
         case "vlv":
            VLVSrch.VLVDemo(de);
            break;
         default:
            Console.WriteLine("usage: elmeRex <sample> <ADsPath>");
            Console.WriteLine("samples: dirsync, dirsyncchanges, invokeget, invokeset, readacl, readace, writeacl, writeace, tombstone, vlv");
            break;
         }
      }

      /// <summary>
      /// Returns text repeated count times.
      /// </summary>
      public static string Repeat(int count, string text)
      {
         // Insert with a count places count copies of text at position 0, e.g. Repeat(3, "ab")
         // gives "ababab". A count of 0 gives an empty string, and a negative count throws
         // ArgumentOutOfRangeException.
         return new System.Text.StringBuilder().Insert(0, text, count).ToString();
      }
   }
}
