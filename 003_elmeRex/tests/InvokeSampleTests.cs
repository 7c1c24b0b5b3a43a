/*
 * Checks the invokeget and invokeset samples against a fresh copy of the directory for each test.
 * Each instance makes its own SampleRun, and Dispose restores the working directory and deletes
 * the copy. The tests assert on the captured console text, and a second run in the same test sees
 * what the first run stored.
 */
using System;
using Xunit;

namespace elmeRex.Tests
{
   public class InvokeSampleTests : IDisposable
   {
      private readonly SampleRun run = new SampleRun();

      public void Dispose()
      {
         run.Dispose();
      }

      [Fact]
      public void InvokeGetReadsJordanEveryWayAndUnlocksHim()
      {
         string output = run.Run("invokeget", SampleRun.Jordan);

         Assert.Contains("(Using InvokeMember) The FullName property is: Jordan Example", output);
         Assert.Contains("(Using InvokeGet and IADsUser) Fullname is: Jordan Example", output);
         Assert.Contains("The Parent property of this object is: LDAP://OU=tech," + SampleRun.Domain, output);
         // The GUID is expected as 32 lowercase hex digits with no dashes.
         Assert.Matches("GUID is: [0-9a-f]{32}", output);
         Assert.Contains("SeeAlso contains multiple values: " + Environment.NewLine +
            "\tCN=desk1,OU=furniture,DC=fabrikam,DC=com" + Environment.NewLine + "\tCN=chair1,OU=furniture,DC=fabrikam,DC=com", output);
         Assert.Contains("otherTelephone attribute" + Environment.NewLine + "\t+1 425 555 0101" + Environment.NewLine + "\t+1 425 555 0102", output);
         Assert.Contains("Account disabled (using IG) is: False", output);
         Assert.Contains("Account locked (using InvokeGet) properly reports: True", output);
         Assert.Contains("LOCKOUT STATUS 133547082000000000", output);
         Assert.Contains("Unlocking account" + Environment.NewLine + "Account locked (using InvokeGet) is: False", output);
         Assert.Contains(@"TS Home Directory: \\tsServer01\home\jordan", output);
         Assert.Contains("Allow Logon to term. server: True", output);

         // The first run unlocked Jordan and stored the change, so this second run on the same
         // copy finds lockoutTime cleared to 0.
         Assert.Contains("lockoutTime is set to: 0", run.Run("invokeget", SampleRun.Jordan));
      }

      [Fact]
      public void InvokeSetWritesWhatALaterRunReads()
      {
         string output = run.Run("invokeset", SampleRun.Jordan);

         // The doubled ": :" is part of the expected text, so changing the sample's print format
         // breaks these asserts.
         Assert.Contains("(displayName) FullName property set by InvokeMember is: : Jordan Example IM", output);
         Assert.Contains("(displayName) Set by the PropertyValueCollection.Value property: : Jordan Example PVC.V", output);
         Assert.Contains("(displayName) The FullName property set by InvokeSet: : Jordan Example IS", output);
         // Ending the expected text at "(" checks that exactly one seeAlso value is printed before
         // the next labelled line.
         Assert.Contains("(seeAlso) The SeeAlso property set (single value) by InvokeSet:" + Environment.NewLine +
            "\tCN=office1,OU=furniture,DC=FABRIKAM,DC=COM" + Environment.NewLine + "(", output);
         Assert.Contains("CN=couch1,OU=furniture,DC=FABRIKAM,DC=COM is present = False", output);
         Assert.Contains("\tCN=chair1,OU=furniture,DC=fabrikam,DC=com" + Environment.NewLine + "\tCN=lamp2,OU=furniture,DC=fabrikam,DC=com", output);
         Assert.Contains("Account disabled (using PVC.V to set and get) is: True", output);
         Assert.Contains("Account disabled (using IS to set and IG to get) is: False", output);
         Assert.Contains("TS Home Drive: Y:", output);

         // A fresh invokeget run reads back what invokeset stored. The last displayName write,
         // made by InvokeSet, wins, seeAlso ends with lamp1 and has no lamp2, and logon to the
         // terminal server is now refused.
         string later = run.Run("invokeget", SampleRun.Jordan);
         Assert.Contains("(Using InvokeMember) The FullName property is: Jordan Example IS", later);
         // With several seeAlso values, InvokeMember hands back an object array, hence the
         // System.Object[] type name.
         Assert.Contains("\tCN=lamp1,OU=furniture,DC=fabrikam,DC=com" + Environment.NewLine + "SeelAlso IM Type is: System.Object[]", later);
         Assert.DoesNotContain("lamp2", later);
         Assert.Contains(@"TS Profile Path: c:\tsProfilesHome", later);
         Assert.Contains("Allow Logon to term. server: False", later);
      }

      [Fact]
      public void InvokeGetOnAUserWithoutSeeAlsoOrDisplayNameShowsEverySetting()
      {
         // Dropping Dana's displayName line from the file leaves the attribute unset, so the
         // PropertyValueCollection.Value line ends with an empty value.
         run.Ldif = run.Ldif.Replace("displayName: Dana Cole\n", "");
         string output = run.Run("invokeget", "LDAP://CN=Dana Cole,OU=tech," + SampleRun.Domain);

         Assert.Contains("(Using the PropertyValueCollection.Value property) The displayName attribute is: " + Environment.NewLine, output);
         // Splitting on the message and subtracting one counts its occurrences; exactly two are
         // expected.
         Assert.Equal(2, output.Split(new[] { "this ADSI property (SeeAlso) is not set" }, StringSplitOptions.None).Length - 1);
         Assert.Contains("Account disabled (using PVC.V) is: False", output);
         // Dana has no Terminal Services settings, so the home drive prints empty. AllowLogon
         // falls back to 1, printed as True on the last line.
         Assert.EndsWith("TS Home Drive: " + Environment.NewLine + "Allow Logon to term. server: True" + Environment.NewLine, output);
      }
   }
}
