/*
 * Runs the vlv, tombstone, dirsync and dirsyncchanges samples, plus the usage text, on a fresh
 * directory copy for each test. It compares the printed lines, using SampleRun.Lines to drop blank
 * lines and carriage returns.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace elmeRex.Tests
{
   public class SearchSampleTests : IDisposable
   {
      private readonly SampleRun run = new SampleRun();

      public void Dispose()
      {
         run.Dispose();
      }

      [Fact]
      public void VlvShowsEmmaAndTheTwoUsersAfterHerInTech()
      {
         // Exactly three DNs are expected in this order: Emma, then the two tech users after her.
         Assert.Equal(new[] {
            "dn:CN=Emma Larsen,OU=tech,DC=fabrikam,DC=com",
            "dn:CN=Jordan Example,OU=tech,DC=fabrikam,DC=com",
            "dn:CN=Pat Sample,OU=tech,DC=fabrikam,DC=com" },
            SampleRun.Lines(run.Run("vlv", "LDAP://OU=tech," + SampleRun.Domain)));
      }

      [Fact]
      public void TombstoneListsBothDeletedObjectsWithTheirParentAndDates()
      {
         string output = run.Run("tombstone", "LDAP://CN=Deleted Objects," + SampleRun.Domain);

         Assert.Contains(@"ADsPath: LDAP://CN=Sam Rivers\0ADEL:", output);
         Assert.Contains("LastKnownParent:\tOU=tech," + SampleRun.Domain, output);
         Assert.Contains(@"ADsPath: LDAP://CN=Lee Hart\0ADEL:", output);
         Assert.Contains("LastKnownParent:\tOU=sales," + SampleRun.Domain, output);
         // The expected dates are built by concatenating DateTime values, so they follow the
         // current culture's format. Together the two objects must show one of these creation
         // dates on two lines.
         Assert.Equal(2, output.Split('\n').Count(l => l.StartsWith("WhenCreated (GMT):\t" + new DateTime(2023, 2, 14, 8, 15, 0)) ||
            l.StartsWith("WhenCreated (GMT):\t" + new DateTime(2022, 11, 1, 12, 0, 0))));
         Assert.Equal(2, output.Split('\n').Count(l => l.StartsWith("WhenCreated (EST):\t")));
      }

      [Fact]
      public void DirSyncReportsOnlyWhatChangedSinceTheSnapshot()
      {
         string domain = "LDAP://" + SampleRun.Domain;
         // Before any snapshot exists dirsyncchanges throws FileNotFoundException. That is why
         // dirsync must run first in this test.
         Assert.Throws<FileNotFoundException>(() => run.Run("dirsyncchanges", domain));

         Assert.Equal(new[] { "The OUs within scope for this synch. search are:",
            "\tLDAP://OU=tech," + SampleRun.Domain, "\tLDAP://OU=technology," + SampleRun.Domain },
            SampleRun.Lines(run.Run("dirsync", domain)));
         // Right after the snapshot nothing has changed, so only False is printed.
         Assert.Equal("False", run.Run("dirsyncchanges", domain).Trim());

         // A change to a user in the OU is not a change to the OUs the snapshot found.
         run.Ldif = run.Ldif.Replace("displayName: Emma Larsen", "displayName: Emma Berg");
         Assert.Equal("False", run.Run("dirsyncchanges", domain).Trim());

         // Adding a description to the tech OU itself is a change to an object the snapshot
         // covers. The report then lists the OU, the new attribute and True.
         run.Ldif = run.Ldif.Replace("ou: tech\n", "ou: tech\ndescription: moved\n");
         string output = run.Run("dirsyncchanges", domain);

         Assert.Equal(new[] { "adsPath of created or changed object: LDAP://OU=tech," + SampleRun.Domain,
            "New or changed attributes", "description: moved", "----------", "True" },
            SampleRun.Lines(output));
         // The cookie was not saved again, so the same change shows on the next run too.
         Assert.Equal(output, run.Run("dirsyncchanges", domain));
      }

      [Fact]
      public void AMissingSampleNamePrintsTheUsage()
      {
         // With no arguments at all, Main reaches the default case through the null switch value.
         Assert.StartsWith("usage: elmeRex <sample> <ADsPath>", run.Run());
         Assert.StartsWith("usage: elmeRex <sample> <ADsPath>", run.Run("unknown", "LDAP://" + SampleRun.Domain));
      }
   }
}
