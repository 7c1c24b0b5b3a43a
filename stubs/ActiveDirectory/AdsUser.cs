// Stand-in for Active Directory and ADSI: the ADSI user object that DirectoryEntry.NativeObject gives. Its
// properties read and write the entry's property cache, as IADsUser does, so CommitChanges stores them.
using ActiveDs;

namespace System.DirectoryServices
{
   internal class AdsUser
   {
      private readonly DirectoryEntry entry;

      public AdsUser(DirectoryEntry entry)
      {
         this.entry = entry;
      }

      private PropertyValueCollection Attribute(string name)
      {
         return entry.Properties[name];
      }

      public string FullName
      {
         get { return (string)Attribute("displayName").Value; }
         set { Attribute("displayName").Value = value; }
      }

      // Writing false unlocks the account by clearing lockoutTime.
      public bool IsAccountLocked
      {
         get
         {
            var lockoutTime = Attribute("lockoutTime").Value as LargeInteger;
            return lockoutTime != null && lockoutTime.Value != 0;
         }
         set
         {
            if (!value) Attribute("lockoutTime").Value = new LargeInteger(0);
         }
      }

      public bool AccountDisabled
      {
         get { return ((int)Attribute("userAccountControl").Value & (int)ADS_USER_FLAG.ADS_UF_ACCOUNTDISABLE) != 0; }
         set
         {
            int flags = (int)Attribute("userAccountControl").Value & ~(int)ADS_USER_FLAG.ADS_UF_ACCOUNTDISABLE;
            Attribute("userAccountControl").Value = value ? flags | (int)ADS_USER_FLAG.ADS_UF_ACCOUNTDISABLE : flags;
         }
      }

      // One value comes back as a string, several as object[], none as null.
      public object SeeAlso
      {
         get { return Attribute("seeAlso").Value; }
         set { Attribute("seeAlso").Value = value; }
      }

      public string Parent
      {
         get { return "LDAP://" + entry.Server + entry.Bind(LdifDirectory.Load()).Parent; }
      }

      public string GUID
      {
         get { return BitConverter.ToString((byte[])Attribute("objectGUID").Value).Replace("-", "").ToLowerInvariant(); }
      }

      // The Terminal Services settings are kept as attributes of this stand-in's own.
      public string TerminalServicesProfilePath
      {
         get { return (string)Attribute("TerminalServicesProfilePath").Value; }
         set { Attribute("TerminalServicesProfilePath").Value = value; }
      }

      public string TerminalServicesHomeDirectory
      {
         get { return (string)Attribute("TerminalServicesHomeDirectory").Value; }
         set { Attribute("TerminalServicesHomeDirectory").Value = value; }
      }

      public string TerminalServicesHomeDrive
      {
         get { return (string)Attribute("TerminalServicesHomeDrive").Value; }
         set { Attribute("TerminalServicesHomeDrive").Value = value; }
      }

      // Unset, logon is allowed, as for a user whose Terminal Services settings were never written.
      public int AllowLogon
      {
         get { return (int)(Attribute("AllowLogon").Value ?? 1); }
         set { Attribute("AllowLogon").Value = value; }
      }

      // No password is kept: the change is recorded as pwdLastSet.
      public void SetPassword(string password)
      {
         Attribute("pwdLastSet").Value = new LargeInteger(DateTime.UtcNow.ToFileTimeUtc());
      }
   }
}
