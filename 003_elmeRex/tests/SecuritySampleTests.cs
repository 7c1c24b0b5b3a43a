/*
 * Runs the readacl, readace, writeacl and writeace samples on Jordan and Dana in a fresh directory
 * copy for each test. The tests check both the printed output and the nTSecurityDescriptor line
 * the samples leave in the LDIF file. Some tests first edit the SDDL in the file to add ACEs for a
 * SID with no account.
 */
using System;
using System.Linq;
using System.Security.Principal;
using Xunit;

namespace elmeRex.Tests
{
   public class SecuritySampleTests : IDisposable
   {
      /// <summary>
      /// The owner and group expected after writeacl, written as a SID string because readacl finds
      /// no account name for it afterwards.
      /// </summary>
      private const string DomainUsers = "S-1-5-21-1004336348-1177238915-682003330-513";
      private readonly SampleRun run = new SampleRun();

      public void Dispose()
      {
         run.Dispose();
      }

      private string Descriptor()
      {
         // Skips lines until Jordan's dn line, then takes the first nTSecurityDescriptor line
         // after it and strips the label, leaving the SDDL. First throws if no such line follows.
         return run.Ldif.Split('\n').SkipWhile(l => l != "dn: CN=Jordan Example,OU=tech," + SampleRun.Domain)
            .First(l => l.StartsWith("nTSecurityDescriptor: ")).Substring("nTSecurityDescriptor: ".Length);
      }

      [Fact]
      public void ReadAclPrintsTheOwnerAndGroupWithTheirNamesAndTheFlags()
      {
         // The group is printed before the owner, each as a SID and then as an account name.
         Assert.Equal(new[] { "ACLs of DE", "Group SID: S-1-5-18", "Owner SID: S-1-5-32-544",
            "Primary Group Account name:\tNT AUTHORITY\\SYSTEM", "Owner Account name:\t\tBUILTIN\\Administrators",
            "ACE's in DACL are properly ordered:\tTrue", "ACE inheritance in DACL is disabled:\tFalse",
            "ACE's in SACL are properly ordered:\tTrue", "ACE inheritance in SACL is disabled:\tFalse" },
            SampleRun.Lines(run.Run("readacl", SampleRun.Jordan)));
      }

      [Fact]
      public void ReadAceListsTheDaclAndTheSacl()
      {
         string output = run.Run("readace", SampleRun.Jordan);
         // The output is split at the SACL heading: the text before it is the DACL part and the
         // rest is the SACL part.
         string dacl = output.Substring(0, output.IndexOf("Read ACEs in SACL"));
         string sacl = output.Substring(dacl.Length);

         // Counting the "ACE Type:" markers gives the number of ACEs: 9 in the DACL and 2 in the
         // SACL.
         Assert.Equal(9, dacl.Split(new[] { "ACE Type:" }, StringSplitOptions.None).Length - 1);
         Assert.Contains("ACE Type:\t\tDeny" + Environment.NewLine + "Trustee:\t\tNT AUTHORITY\\ANONYMOUS LOGON" + Environment.NewLine +
            "ActiveDirectoryRights:\tWriteProperty", dacl);
         Assert.Contains("Trustee:\t\tBUILTIN\\Administrators" + Environment.NewLine + "ActiveDirectoryRights:\tListChildren, ReadProperty", dacl);
         Assert.Contains("InheritanceType:\tInheritance includes the object's children and descendents.", dacl);
         Assert.Contains("InheritanceType:\tInheritance includes the object itself and its children.", dacl);
         Assert.Contains("InheritanceType:\tInheritance includes the object's immediate children only.", dacl);
         Assert.Contains("ACE inherited:\t\tTrue", dacl);
         Assert.Equal(2, sacl.Split(new[] { "ACE Type:" }, StringSplitOptions.None).Length - 1);
         Assert.Contains("ACE Type:\t\tSuccess, Failure" + Environment.NewLine + "Trustee:\t\tEveryone" + Environment.NewLine +
            "ActiveDirectoryRights:\tWriteDacl, WriteOwner", sacl);

         // Dana's descriptor yields no ACEs, so the readace output ends with this message.
         Assert.EndsWith("There are no ACEs associated with this ACL." + Environment.NewLine,
            run.Run("readace", "LDAP://CN=Dana Cole,OU=tech," + SampleRun.Domain));
      }

      [Fact]
      public void ReadAceShowsATrusteeWithNoAccountAsItsSidAndListsTheRest()
      {
         const string deleted = "S-1-5-21-1004336348-1177238915-682003330-1111";
         // A SID with no account is inserted after the anonymous deny ACE in the DACL and before
         // the Everyone audit ACE in the SACL. This raises the ACE count from 9 + 2 = 11 to 13,
         // and both new trustees must print as the raw SID.
         run.Ldif = run.Ldif.Replace("D:(D;;WP;;;AN)", "D:(D;;WP;;;AN)(A;;RP;;;" + deleted + ")")
            .Replace("S:(AU;SA;WP;;;WD)", "S:(AU;SA;WP;;;" + deleted + ")(AU;SA;WP;;;WD)");
         string output = run.Run("readace", SampleRun.Jordan);

         Assert.Equal(13, output.Split(new[] { "ACE Type:" }, StringSplitOptions.None).Length - 1);
         Assert.Equal(2, output.Split(new[] { "Trustee:\t\t" + deleted + Environment.NewLine }, StringSplitOptions.None).Length - 1);
      }

      [Fact]
      public void WriteAclStoresTheNewOwnerGroupAndProtection()
      {
         Assert.Equal(new[] { "Set the Domain Users group as the primary group on the security descriptor",
            "Set the Domain Users group as the primary owner on the security descriptor", "Enabled inheritance",
            "Disabled inheritance and copied existing audit rules", "Disabled inheritance and removed existing audit rules" },
            SampleRun.Lines(run.Run("writeacl", SampleRun.Jordan)));

         string descriptor = Descriptor();
         // Owner and group both hold the Domain Users SID, owner first, ahead of the DACL.
         Assert.StartsWith("O:" + DomainUsers + "G:" + DomainUsers + "D:(", descriptor);
         // The inherited audit rule was copied in as an explicit one before inheritance was cut.
         Assert.EndsWith("S:P(AU;CISAFA;WDWO;;;WD)(AU;SA;WP;;;WD)", descriptor);

         // Here no account name is found for the domain SID, so the names show the SID.
         Assert.Equal(new[] { "ACLs of DE", "Group SID: " + DomainUsers, "Owner SID: " + DomainUsers,
            "Primary Group Account name:\t" + DomainUsers, "Owner Account name:\t\t" + DomainUsers },
            SampleRun.Lines(run.Run("readacl", SampleRun.Jordan)).Take(5));
      }

      [Fact]
      public void WriteAceStopsAtTranslatingTheDomainAccount()
      {
         string before = Descriptor();
         // writeace throws IdentityNotMappedException, and the stored descriptor must be unchanged
         // afterwards, so nothing is written before the failure.
         Assert.Throws<IdentityNotMappedException>(() => run.Run("writeace", SampleRun.Jordan));
         Assert.Equal(before, Descriptor());
      }
   }
}
