using System.IO;
using System;
using System.DirectoryServices;
using System.Security.Principal;
using System.Security.AccessControl; 
using System.Security.Permissions; 
using System.Management; // need for SID to name conversions

namespace elmeRex  
{ 
   /// <summary>
   /// Samples that read and change the security descriptor of a directory object. The
   /// ActiveDirectorySecurity passed in is expected to come from the same DirectoryEntry, so
   /// CommitChanges on that entry writes its edits back.
   /// </summary>
   class ADSecurity 
   { 

      // To run this sample, you should be using a domain user account with at least 
      // read access rights to Directory Service.
      // Run this code from a domain member; however, this code will use the objAttributevalues 
      // of the Directory Service object.
      // Both methods perform the same task, but the underlying APIs are different.

      ///<summary>
      ///<para>This method reads the ACLs of the supplied DirectoryEntry</para>
      ///<para>iterates through the ACLs and writes the results to the console.</para>
      ///<para>The following content is written: Account SID, Account name</para>
      ///</summary>
      ///<param name="de">DirectoryEntry to manipulate</param> 
      ///<param name="sd">DirectorySecurity object to manipulate</param> 
      ///<returns>void</returns> 
      ///<ExternalCompany>Microsoft Windows XP Build 2600</ExternalCompany> 

      public static void ADSReadACLsExp(DirectoryEntry de, ActiveDirectorySecurity sd)
      {
         // Only the descriptor is read here. The DirectoryEntry is used for nothing else, so no
         // CommitChanges is needed.
         Console.WriteLine("\r\nACLs of DE");

         /***************************************************************/
         // Get security ids (SID)                     
         /***************************************************************/  
         string primaryGroup = sd.GetGroup(
            typeof(SecurityIdentifier)).Value;
         Console.WriteLine("Group SID: {0}",primaryGroup);

         // GetGroup and GetOwner can return null when the descriptor was loaded without those
         // parts, and then .Value throws a NullReferenceException.
         string owner = sd.GetOwner(
            typeof(SecurityIdentifier)).Value;
         Console.WriteLine("Owner SID: {0}",owner);

         /****************************************************************/
         // Get account names                     
         /****************************************************************/
         // Translate throws an IdentityNotMappedException when the SID has no account name, for
         // example an orphaned SID. Such a SID is shown as the SID, and the listing goes on.
         try
         {
            NTAccount pGroup = (NTAccount)sd.GetGroup(
               typeof(SecurityIdentifier)).Translate(
               typeof(NTAccount));
            Console.WriteLine("Primary Group Account name:\t{0}",pGroup.Value);
         }
         catch(IdentityNotMappedException)
         {
            Console.WriteLine("Primary Group Account name:\t{0}",primaryGroup);
         }
 
         try
         {
            NTAccount accountname = (NTAccount)(sd.GetOwner(
               typeof(SecurityIdentifier))).Translate(
               typeof(NTAccount));
            Console.WriteLine("Owner Account name:\t\t{0}",accountname.Value);
         }
         catch(IdentityNotMappedException)
         {
            Console.WriteLine("Owner Account name:\t\t{0}",owner);
         }

         /***************************************************************/
         // Get Properties                     
         /***************************************************************/ 
         Console.WriteLine("ACE's in DACL are properly ordered:\t{0}", 
            sd.AreAccessRulesCanonical);
         Console.WriteLine("ACE inheritance in DACL is disabled:\t{0}", 
            sd.AreAccessRulesProtected);
         Console.WriteLine("ACE's in SACL are properly ordered:\t{0}", 
            sd.AreAuditRulesCanonical);
         Console.WriteLine("ACE inheritance in SACL is disabled:\t{0}", 
            sd.AreAuditRulesProtected);
           
      }// end ADSReadACLs
      /// <summary>
      /// <para>This method iterates through the ACEs of AuthorizationRuleCollection and 
      /// writes the content of the ACEs to the console. The following content in the 
      /// ACEs is writen: trustees, ctrl type, ADSI rights, inheritance types. </para>
      /// </summary>
      /// <param name="aCL">An AuthorizationRuleCollection holding ACE entries.</param>
      /// <returns>void</returns>
      ///<ExternalCompany>Microsoft Windows XP Build 2600</ExternalCompany> 
      public static void ADSReadACEsExp(AuthorizationRuleCollection aCL)
      {
         // On an empty collection aCL[0] would be out of range, so the method returns before the
         // type check.
         if (aCL.Count == 0)
         {
            Console.WriteLine("There are no ACEs associated with this ACL.");
            return;
         }

         // An AccessRuleCollection can hold DACLs, SACLs
         string DACLorSACL =(aCL[0].GetType().Name == "ActiveDirectoryAccessRule") ? "DACL":"SACL"; 

         Console.WriteLine("\r\nRead ACEs in {0}\n",DACLorSACL); 
         NTAccount NTaccount;    // used for trustee      
         if(DACLorSACL == "DACL")
         {
            foreach(ActiveDirectoryAccessRule acl in aCL)
            { 
               /***************************************************************/
               // Display Trustees               
               /***************************************************************/
               Console.WriteLine("ACE Type:\t\t{0}",acl.AccessControlType);                  
               // This throws IdentityNotMappedException for a SID that cannot be resolved, for
               // example the SID of a deleted account; that trustee is shown as the SID.
               try
               {
                  NTaccount = (NTAccount)acl.IdentityReference.Translate(typeof(NTAccount));
                  Console.WriteLine("Trustee:\t\t{0}",NTaccount.Value);
               }
               catch(IdentityNotMappedException)
               {
                  Console.WriteLine("Trustee:\t\t{0}",acl.IdentityReference.Value);
               }

               /***************************************************************/
               // Display Rights 
               /***************************************************************/ 
               Console.WriteLine("ActiveDirectoryRights:\t{0}",acl.ActiveDirectoryRights);

               /***************************************************************/
               // Display Inheritance 
               /***************************************************************/ 

               /* InheritanceFlags.None
                     Applies only to the object to which the ACE is attached. 
                     
                  InheritanceFlags.ContainerInherit  
                     Inherited by child container objects*/

               string strInheritType;
               Console.WriteLine("ACE inherited:\t\t{0}",acl.IsInherited.ToString());

               // InheritanceFlags is a flags enum. A combined value prints as "ContainerInherit,
               // ObjectInherit", which matches no case and falls to the default branch.
               strInheritType = acl.InheritanceFlags.ToString();

               Console.Write("InheritanceFlag:\t");
               switch(strInheritType)
               {
               case("ContainerInherit"):                  
                  Console.WriteLine("Inherited by child container objects"); 
                  break;
               case("None"):
                  Console.WriteLine("Not inherited by any child objects");
                  break;  
               case("ObjectInherit"):
                  Console.WriteLine("Inherited by child leaf objects");
                  break; 
               default:
                  Console.WriteLine("InheritanceFlag unknown");
                  break;
               }  // end switch

               /*   InheritanceFlags.None
                       Applies only to the object to which the ACE is attached. 
                     
                  InheritanceFlags.ContainerInherit  
                       Inherited by child container objects*/
               if(strInheritType != "None" & strInheritType != "Inherited by child container objects")
               {
                  Console.Write("PropogationFlag:\t");
                  // PropagationFlags is also a flags enum, so "NoPropagateInherit, InheritOnly"
                  // falls to the default branch.
                  string strPropagate = acl.PropagationFlags.ToString(); 

                  switch(strPropagate)
                  {
                     /*PropagationFlags.None
                        Specifies no propagation flag for the ACE. */
                  case("None"):                
                     Console.WriteLine("Not set");
                     break;

                     /*PropagationFlags.NoPropagateInherit
                        The ACE is not propagated to child objects. */
                  case("NoPropagateInherit"):
                     Console.WriteLine("ACE is not propagated to child objects");
                     break;

                     /*PropagationFlags.InheritOnly
                        The ACE is propagated only to child objects. 
                        This includes both container and leaf child objects. */
                  case("InheritOnly"):
                     Console.WriteLine("Propagated only to child objects");
                     break; 
                  default:
                     Console.WriteLine("PropagationFlags unknown");
                     break;
                  } // end switch
               }// end if
               Console.Write("InheritanceType:\t");
               // ActiveDirectorySecurityInheritance has single values, so every defined value has
               // its own case here.
               string strFlags = acl.InheritanceType.ToString();
               switch (strFlags)
               {
                  // All = The ACE applies to an object and all its children.
               case("All"):
                  Console.WriteLine("Inheritance includes the object itself, its children, and its descendents");
                  break;
                  // Children = The ACE applies to an object's immediate children only.
               case("Children"):
                  Console.WriteLine("Inheritance includes the object's immediate children only.");
                  break;
                  // Descendents = The ACE applies to an object's descendants.
               case("Descendents"):
                  Console.WriteLine("Inheritance includes the object's children and descendents.");
                  break;
                  // None = No inheritance. 
               case("None"):
                  Console.WriteLine("No inheritance.");
                  break;
                  // SelfAndChildren = The ACE applies to an object and its immediate children only.
               case("SelfAndChildren"):
                  Console.WriteLine("Inheritance includes the object itself and its children.");
                  break;
               default:
                  Console.WriteLine("Inheritance type unknown");
                  break;
               }
               Console.WriteLine(Program.Repeat(40,"-"));
            }// end for each ACL
         } // end if DACL

         if(DACLorSACL == "SACL")
         {
            // The cast to ActiveDirectoryAuditRule depends on the DACL or SACL decision above; the
            // rule type fixes that decision.
            foreach(ActiveDirectoryAuditRule acl in aCL)
            {
               /***************************************************************/
               // Read Auditors 
               /***************************************************************/
               Console.WriteLine("ACE Type:\t\t{0}",acl.AuditFlags);                  
               // An unresolvable SID is shown as the SID here as in the DACL branch.
               try
               {
                  NTaccount = (NTAccount)acl.IdentityReference.Translate(typeof(NTAccount));
                  Console.WriteLine("Trustee:\t\t{0}",NTaccount.Value);
               }
               catch(IdentityNotMappedException)
               {
                  Console.WriteLine("Trustee:\t\t{0}",acl.IdentityReference.Value);
               }

               /***************************************************************/
               // Get Rights 
               /***************************************************************/ 
               Console.WriteLine("ActiveDirectoryRights:\t{0}",acl.ActiveDirectoryRights);

               /***************************************************************/
               // Get Inheritance 
               /***************************************************************/ 
               Console.WriteLine("ACE inherited:\t\t{0}",acl.IsInherited.ToString());
               string strInheritType;
               strInheritType = acl.InheritanceFlags.ToString();

               Console.Write("InheritanceFlag:\t");
               switch(strInheritType)
               {
               case("ContainerInherit"):                  
                  Console.WriteLine("Inherited by child container objects"); 
                  break;
               case("None"):
                  Console.WriteLine("Not inherited by any child objects");
                  break;  
               case("ObjectInherit"):
                  Console.WriteLine("Inherited by child leaf objects");
                  break; 
               default:
                  Console.WriteLine("InheritanceFlag unknown");
                  break;
               }  // end switch

               if(strInheritType != "None" & strInheritType != "Inherited by child container objects")
               {
                  Console.Write("PropogationFlag:\t");
                   
                  string strPropagate; 
                  strPropagate = acl.PropagationFlags.ToString(); 
                  switch(strPropagate)
                  {
                     /*PropagationFlags.None
                        Specifies no propagation flag for the ACE. */
                  case("None"):                
                     Console.WriteLine("Not set");
                     break;

                     /*PropagationFlags.NoPropagateInherit
                        The ACE is not propagated to child objects. */
                  case("NoPropagateInherit"):
                     Console.WriteLine("ACE is not propagated to child objects");
                     break;

                     /*PropagationFlags.InheritOnly
                        The ACE is propagated only to child objects. 
                        This includes both container and leaf child objects. */
                  case("InheritOnly"):
                     Console.WriteLine("Propagated only to child objects");
                     break; 
                  default:
                     Console.WriteLine("PropagationFlags unknown");
                     break;
                  } // end switch
               }// end if
               Console.Write("InheritanceType:\t");
               string strFlags = acl.InheritanceType.ToString();
               switch (strFlags)
               {
                  // All = The ACE applies to an object and all its children.
               case("All"):
                  Console.WriteLine("Inheritance includes the object itself, its children, and its descendents");
                  break;
                  // Children = The ACE applies to an object's immediate children only.
               case("Children"):
                  Console.WriteLine("Inheritance includes the object's immediate children only.");
                  break;
                  // Descendents = The ACE applies to an object's descendants.
               case("Descendents"):
                  Console.WriteLine("Inheritance includes the object's children and descendents.");
                  break;
                  // None = No inheritance. 
               case("None"):
                  Console.WriteLine("No inheritance.");
                  break;
                  // SelfAndChildren = The ACE applies to an object and its immediate children only.
               case("SelfAndChildren"):
                  Console.WriteLine("Inheritance includes the object itself and its children.");
                  break;
               default:
                  Console.WriteLine("Inheritance type unknown");
                  break;
               }
               Console.WriteLine(Program.Repeat(40,"-"));
            }// end for each DN
         }// end if SACL
      }// end ADSReadACEs

      ///<summary>
      ///<para>This method sets the ACLs of the supplied DirectoryEntry</para>
      ///<para>writes the results to the console.</para>
      ///<para>The following content is written: na</para>
      ///</summary>
      ///<param name="de">DirectoryEntry to manipulate</param> 
      ///<param name="sd">DirectorySecurity object to manipulate</param> 
      ///<returns>void</returns> 
      ///<ExternalCompany>Microsoft Windows XP Build 2600</ExternalCompany> 

      public static void DSWriteACLsExp(DirectoryEntry de, ActiveDirectorySecurity sd)
      {
         /********************************************/ 
         // Set primary group and owner
         /********************************************/               
        
         NTAccount acct = new NTAccount("FABRIKAM","Domain Users");
         
         /***************************************************************/
         // Set primary group SID:                     
         /***************************************************************/ 
         sd.SetGroup(acct);
         // Each step is committed on its own, so the object keeps every change made before a step
         // that fails.
         de.CommitChanges();
         Console.WriteLine("Set the Domain Users group as the primary group on the security descriptor");

         /***************************************************************/
         // Set owner SID                      
         /***************************************************************/ 
         sd.SetOwner(acct);
         // Owner and primary group are set to the same account. Writing an owner can be refused
         // unless the caller holds the needed rights, and that makes CommitChanges throw.
         de.CommitChanges();
         Console.WriteLine("Set the Domain Users group as the primary owner on the security descriptor");

 
         /********************************************/ 
         // Set DACL protection and assign semantics
         // for inheritance of access rules and existing access 
         /********************************************/               
 
         /***************************************************************/
         // Enable inheritance:                     
         /***************************************************************/ 

         sd.SetAccessRuleProtection(false, false);
         // SetAccessRuleProtection(false, …) turns inheritance on. The second argument is ignored
         // when the first is false.
         de.CommitChanges();
         
         Console.WriteLine("Enabled inheritance");



         /********************************************/ 
         // Now set SACL protection and inheritance semantics
         // for inheritance of audit rules and existing access.
         /********************************************/
         
         /***************************************************************/
         // Disable inheritance and copy inherited audit rules:                     
         /***************************************************************/ 
         sd.SetAuditRuleProtection(true, true);
         // With (true, true) the inherited audit rules are copied in as explicit rules before
         // inheritance is cut. Reading or writing the SACL needs the Sacl security mask (see
         // deConfig.GetSACL) and the auditing privilege.
         de.CommitChanges();         
         Console.WriteLine("Disabled inheritance and copied existing audit rules");

         /***************************************************************/
         // Disable inheritance and remove inherited audit rules                      
         /***************************************************************/ 
         sd.SetAuditRuleProtection(true, false);
         de.CommitChanges();         
         Console.WriteLine("Disabled inheritance and removed existing audit rules");

      }// end DSWriteACLs

      /// <summary>
      /// <para>This method writes ACEs to the supplied DirectoryEntry.</para>
      /// </summary>
      /// <param name="de"></param>
      /// <param name="aCL">An AuthorizationRuleCollection holding ACE entries.</param>
      /// <returns>void</returns>
      ///<ExternalCompany>Microsoft Windows XP Build 2600</ExternalCompany> 
      public static void DSWriteACEsExp(DirectoryEntry de, 
     ActiveDirectorySecurity sd)
      {
         // sid for pat.sample, maintained from run to run
         
         NTAccount ntx = new NTAccount("FABRIKAM","pat.sample");
         // Translate throws when the account does not exist in the domain. Nothing is then added
         // or removed.
         IdentityReference sid = ntx.Translate(
            typeof(SecurityIdentifier));

         /***************************************************************/
         // Add list contents access for a user to the DACL using a pre-defined access rule.
         /***************************************************************/ 
         sd.AddAccessRule(new ListChildrenAccessRule(new SecurityIdentifier(
            sid.Value), AccessControlType.Allow)); 
         // The rule must be committed before RemoveAccess, otherwise the add and the remove would
         // cancel each other in the local descriptor and nothing would reach the directory.
         de.CommitChanges();

         Console.WriteLine("Added a new ACE for user pat.sample to grant Pat the List Contents permission.");

         /***************************************************************/
         // Remove allowed access for a user from the DACL using RemoveAccess.                     
         /***************************************************************/  
         sd.RemoveAccess(new SecurityIdentifier(sid.Value), 
            AccessControlType.Allow);
         de.CommitChanges();



     
         Console.WriteLine("Removed the Allow type ACE just assigned to Pat");

      }// end DSWriteACEs

      /// <summary>
      /// Looks up a SID through WMI Win32_Account on the given server. It returns the first match
      /// as "DOMAIN\name", or the fixed text "account not found" when there are no rows.
      /// </summary>
      private static string GetUserNameFromSID(
         string domainControllerName, string SID)
      {
         string[] array = new string[2]{ "Domain", "Name" };
         // the CIM_Account class has the data we want in the Win32_Account subclass
         // SID is available in the CIM_Account class

         SelectQuery query = new SelectQuery("Win32_Account", "SID = '" + 
            (SID ?? string.Empty).Replace("\\", "\\\\").Replace("'", "\\'") + "'", array);

         ManagementScope scope = new ManagementScope();
         scope.Path = new ManagementPath(@"root\CIMV2");
         scope.Path.Server = domainControllerName;

         ManagementObjectSearcher searcher = 
            new ManagementObjectSearcher(scope,query);


         using (ManagementObjectCollection res = searcher.Get())
         {
            foreach (ManagementObject mo in res)
            {
               // This assumes Domain and Name are filled in on the first row. A null value would
               // make ToString throw.
               string domain = mo.Properties["Domain"].Value.ToString();
               string name = mo.Properties["Name"].Value.ToString();
               return (domain + @"\" + name);
            } // end for each mo
         }// end using ManagementObjectCollection
         return "account not found";
      }// end GetUserName
   }// end class ADSecurity
}// end namespace elmeRex
