// Stand-in for Active Directory and ADSI: an object's security descriptor, kept as its nTSecurityDescriptor
// in SDDL form. Mono's DirectoryObjectSecurity does the work; this adds what it lacks.
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text.RegularExpressions;

namespace System.DirectoryServices
{
   [Flags]
   public enum ActiveDirectoryRights
   {
      CreateChild = 0x1,
      DeleteChild = 0x2,
      ListChildren = 0x4,
      Self = 0x8,
      ReadProperty = 0x10,
      WriteProperty = 0x20,
      DeleteTree = 0x40,
      ListObject = 0x80,
      ExtendedRight = 0x100,
      Delete = 0x10000,
      ReadControl = 0x20000,
      GenericExecute = 0x20004,
      GenericWrite = 0x20028,
      GenericRead = 0x20094,
      WriteDacl = 0x40000,
      WriteOwner = 0x80000,
      GenericAll = 0xF01FF,
      Synchronize = 0x100000,
      AccessSystemSecurity = 0x1000000
   }

   public enum ActiveDirectorySecurityInheritance
   {
      None = 0,
      All = 1,
      Descendents = 2,
      SelfAndChildren = 3,
      Children = 4
   }

   [Flags]
   public enum SecurityMasks
   {
      Owner = 1,
      Group = 2,
      Dacl = 4,
      Sacl = 8
   }

   public class DirectoryEntryConfiguration
   {
      public DirectoryEntryConfiguration()
      {
         SecurityMasks = SecurityMasks.Owner | SecurityMasks.Group | SecurityMasks.Dacl;
      }

      public SecurityMasks SecurityMasks { get; set; }

      internal AccessControlSections Sections
      {
         get
         {
            return (SecurityMasks.HasFlag(SecurityMasks.Owner) ? AccessControlSections.Owner : 0) |
               (SecurityMasks.HasFlag(SecurityMasks.Group) ? AccessControlSections.Group : 0) |
               (SecurityMasks.HasFlag(SecurityMasks.Dacl) ? AccessControlSections.Access : 0) |
               (SecurityMasks.HasFlag(SecurityMasks.Sacl) ? AccessControlSections.Audit : 0);
         }
      }
   }

   internal static class Inheritance
   {
      public static ActiveDirectorySecurityInheritance Of(InheritanceFlags inheritance, PropagationFlags propagation)
      {
         if (inheritance == InheritanceFlags.None) return ActiveDirectorySecurityInheritance.None;
         switch (propagation)
         {
            case PropagationFlags.InheritOnly: return ActiveDirectorySecurityInheritance.Descendents;
            case PropagationFlags.NoPropagateInherit: return ActiveDirectorySecurityInheritance.SelfAndChildren;
            case PropagationFlags.InheritOnly | PropagationFlags.NoPropagateInherit: return ActiveDirectorySecurityInheritance.Children;
            default: return ActiveDirectorySecurityInheritance.All;
         }
      }
   }

   /// <summary>
   /// This stub has only an internal constructor taking a raw access mask, whereas .NET's
   /// ActiveDirectoryAccessRule has public constructors taking ActiveDirectoryRights.
   /// </summary>
   public class ActiveDirectoryAccessRule : ObjectAccessRule
   {
      internal ActiveDirectoryAccessRule(IdentityReference identity, int accessMask, bool isInherited, InheritanceFlags inheritance,
         PropagationFlags propagation, Guid objectType, Guid inheritedObjectType, AccessControlType type)
         : base(identity, accessMask, isInherited, inheritance, propagation, objectType, inheritedObjectType, type)
      {
      }

      public ActiveDirectoryRights ActiveDirectoryRights
      {
         get { return (ActiveDirectoryRights)AccessMask; }
      }

      public ActiveDirectorySecurityInheritance InheritanceType
      {
         get { return Inheritance.Of(InheritanceFlags, PropagationFlags); }
      }
   }

   public class ListChildrenAccessRule : ActiveDirectoryAccessRule
   {
      public ListChildrenAccessRule(IdentityReference identity, AccessControlType type)
         : base(identity, (int)ActiveDirectoryRights.ListChildren, false, InheritanceFlags.None, PropagationFlags.None, Guid.Empty, Guid.Empty, type)
      {
      }
   }

   /// <summary>
   /// As with the access rule, the constructor is internal here, whereas .NET's
   /// ActiveDirectoryAuditRule has public constructors.
   /// </summary>
   public class ActiveDirectoryAuditRule : ObjectAuditRule
   {
      internal ActiveDirectoryAuditRule(IdentityReference identity, int accessMask, bool isInherited, InheritanceFlags inheritance,
         PropagationFlags propagation, Guid objectType, Guid inheritedObjectType, AuditFlags flags)
         : base(identity, accessMask, isInherited, inheritance, propagation, objectType, inheritedObjectType, flags)
      {
      }

      public ActiveDirectoryRights ActiveDirectoryRights
      {
         get { return (ActiveDirectoryRights)AccessMask; }
      }

      public ActiveDirectorySecurityInheritance InheritanceType
      {
         get { return Inheritance.Of(InheritanceFlags, PropagationFlags); }
      }
   }

   public class ActiveDirectorySecurity : DirectoryObjectSecurity
   {
      public override Type AccessRightType
      {
         get { return typeof(ActiveDirectoryRights); }
      }

      public override Type AccessRuleType
      {
         get { return typeof(ActiveDirectoryAccessRule); }
      }

      public override Type AuditRuleType
      {
         get { return typeof(ActiveDirectoryAuditRule); }
      }

      public override AccessRule AccessRuleFactory(IdentityReference identityReference, int accessMask, bool isInherited,
         InheritanceFlags inheritanceFlags, PropagationFlags propagationFlags, AccessControlType type)
      {
         return AccessRuleFactory(identityReference, accessMask, isInherited, inheritanceFlags, propagationFlags, type, Guid.Empty, Guid.Empty);
      }

      public override AccessRule AccessRuleFactory(IdentityReference identityReference, int accessMask, bool isInherited,
         InheritanceFlags inheritanceFlags, PropagationFlags propagationFlags, AccessControlType type, Guid objectType, Guid inheritedObjectType)
      {
         return new ActiveDirectoryAccessRule(identityReference, accessMask, isInherited, inheritanceFlags, propagationFlags, objectType, inheritedObjectType, type);
      }

      public override AuditRule AuditRuleFactory(IdentityReference identityReference, int accessMask, bool isInherited,
         InheritanceFlags inheritanceFlags, PropagationFlags propagationFlags, AuditFlags flags)
      {
         return AuditRuleFactory(identityReference, accessMask, isInherited, inheritanceFlags, propagationFlags, flags, Guid.Empty, Guid.Empty);
      }

      public override AuditRule AuditRuleFactory(IdentityReference identityReference, int accessMask, bool isInherited,
         InheritanceFlags inheritanceFlags, PropagationFlags propagationFlags, AuditFlags flags, Guid objectType, Guid inheritedObjectType)
      {
         return new ActiveDirectoryAuditRule(identityReference, accessMask, isInherited, inheritanceFlags, propagationFlags, objectType, inheritedObjectType, flags);
      }

      // Mono's SDDL parser misreads an owner or group given as S-1-... when another part follows, and drops
      // the protected flag (P) of the DACL and SACL, so those are set here.
      internal void Load(string sddl, AccessControlSections sections)
      {
         Match parts = Regex.Match(sddl, @"^(O:(?<owner>S-[\d-]+|[A-Z]{2}))?(G:(?<group>S-[\d-]+|[A-Z]{2}))?(?<rest>.*)$");
         string rest = parts.Groups["rest"].Value;
         SetSecurityDescriptorSddlForm(rest, sections & (AccessControlSections.Access | AccessControlSections.Audit));
         if (parts.Groups["owner"].Success && sections.HasFlag(AccessControlSections.Owner))
            base.SetOwner(new SecurityIdentifier(parts.Groups["owner"].Value));
         if (parts.Groups["group"].Success && sections.HasFlag(AccessControlSections.Group))
            base.SetGroup(new SecurityIdentifier(parts.Groups["group"].Value));
         if (sections.HasFlag(AccessControlSections.Access)) base.SetAccessRuleProtection(Regex.IsMatch(rest, "D:[A-Z]*P"), true);
         if (sections.HasFlag(AccessControlSections.Audit)) base.SetAuditRuleProtection(Regex.IsMatch(rest, "S:[A-Z]*P"), true);
      }

      // A domain account is resolved through the directory: the entry with that sAMAccountName, by its objectSid.
      private static IdentityReference Resolve(IdentityReference identity)
      {
         if (!(identity is NTAccount)) return identity;
         string[] name = identity.Value.Split('\\');
         // Unlike .NET, which translates an NTAccount through Windows, this looks only in the
         // directory file. The part after the backslash must equal sAMAccountName, ignoring case.
         // Any part before it must appear as a DC= component of the entry's DN; for example, a
         // name starting D\ needs ",DC=D," in the DN.
         LdifEntry account = LdifDirectory.Load().Entries.FirstOrDefault(e =>
            string.Equals(e.First("sAMAccountName"), name.Last(), StringComparison.OrdinalIgnoreCase) &&
            (name.Length == 1 || e.Dn.IndexOf(",DC=" + name[0] + ",", StringComparison.OrdinalIgnoreCase) >= 0) &&
            e.Attributes.ContainsKey("objectSid"));
         if (account == null) throw new IdentityNotMappedException("No account in the directory is named " + identity.Value + ".");
         return new SecurityIdentifier((byte[])account.Attributes["objectSid"][0], 0);
      }

      public new void SetOwner(IdentityReference identity)
      {
         base.SetOwner(Resolve(identity));
      }

      public new void SetGroup(IdentityReference identity)
      {
         base.SetGroup(Resolve(identity));
      }

      public void AddAccessRule(ActiveDirectoryAccessRule rule)
      {
         base.AddAccessRule(rule);
      }

      // Mono does not remove rules, so the explicit ACEs of that identity and type are taken out of the
      // descriptor here.
      public void RemoveAccess(IdentityReference identity, AccessControlType type)
      {
         var sid = (SecurityIdentifier)Resolve(identity);
         var descriptor = new RawSecurityDescriptor(GetSecurityDescriptorSddlForm(AccessControlSections.Access));
         RawAcl acl = descriptor.DiscretionaryAcl;
         for (int i = acl.Count - 1; i >= 0; i--)
         {
            var ace = acl[i] as QualifiedAce;
            if (ace != null && !ace.IsInherited && ace.SecurityIdentifier == sid &&
               (ace.AceQualifier == AceQualifier.AccessAllowed) == (type == AccessControlType.Allow))
               acl.RemoveAce(i);
         }
         Load(descriptor.GetSddlForm(AccessControlSections.Access), AccessControlSections.Access);
      }

      // With inheritance cut and kept, the inherited audit rules become explicit ones, which Mono leaves out.
      public new void SetAuditRuleProtection(bool isProtected, bool preserveInheritance)
      {
         if (isProtected && preserveInheritance)
            foreach (ActiveDirectoryAuditRule rule in GetAuditRules(false, true, typeof(SecurityIdentifier)))
               AddAuditRule(new ActiveDirectoryAuditRule(rule.IdentityReference, (int)rule.ActiveDirectoryRights, false, rule.InheritanceFlags,
                  rule.PropagationFlags, rule.ObjectType, rule.InheritedObjectType, rule.AuditFlags));
         base.SetAuditRuleProtection(isProtected, false);
      }
   }
}
