using System;
using System.DirectoryServices;
using System.Reflection;
using System.Configuration;
using ActiveDs;
using System.Runtime.InteropServices;

namespace elmeRex
{
   /// <summary>
   /// Samples that read and write user properties three ways: through the ADSI COM object via
   /// Invoke, InvokeGet and InvokeSet, through reflection with InvokeMember, and through the
   /// Properties collection.
   /// </summary>
   class InvokeMethods
   {

      ///<summary>
      ///<para>In this method, the IADsUser::SetPassword method invoked  </para>
      ///<para>method is invoked using DirectoryEntry.Invoke.</para>
      ///<para>The arguments passed to the invoked method are inline.</para>
      ///<para>ALSO, read properties using IADs, IADsUsers, and 
      /// DirectorySearcher.Properties </para>
      ///</summary>
      ///<param name="de">directory entry to pass to method</param> 
      ///<returns>na</returns>
      ///<ExternalCompany>Microsoft Windows XP Build 2600</ExternalCompany> 
      public static void InvokeGetExp(DirectoryEntry de)
      {
         /**********************************************************/
         // Simple Invoke Get examples 
         /**********************************************************/
         // Sample COM style invocation

         // The new password is the NewPassword setting in elmeRex.exe.config.
         de.Invoke("SetPassword", new object[] { ConfigurationManager.AppSettings["NewPassword"] });
         // After using Invoke, the change has not been made
         // in the directory; however, the local property cache 
         // has been updated. If there is a call to RefreshCache 
         // or the properties are reloaded by another series
         // of operations, the properties will be updated. 
         // So, to be safe, commit the change:
         de.CommitChanges(); 


         // second option: use the InvokeMember method
         object adUser = de.NativeObject;
         // The type of the native COM object supports late-bound InvokeMember calls against the
         // IADsUser members.
         Type ADUserType = adUser.GetType();
         // user full name
         string fullName = (string)ADUserType.InvokeMember("FullName",
            BindingFlags.GetProperty,
            null,adUser,null); 
         Console.WriteLine("(Using InvokeMember) The FullName property" + 
            " is: {0}",fullName);     


         // Get IsAccountLocked property
         bool accountLocked = (bool)ADUserType.InvokeMember("IsAccountLocked",
            BindingFlags.GetProperty,
            null,adUser,null);         
         Console.WriteLine("The IsAccountLocked property is: {0}"
            ,accountLocked);


         // Third option: This example also uses the PVC
         Console.WriteLine("(Using the PropertyValueCollection.Value property) The " + 
            "displayName attribute is: {0}", Convert.ToString(de.Properties["displayName"].Value));
         // Implicit conversion of PropertyValueCollection.Value to a string

         Console.WriteLine("The displayName attribute is: {0}", 
            de.Properties["displayName"].Value);
         /************************************************************/
         // Invoke Get using IAdsUser, IAdsOtherIdentity, and IAdsProperyList
         /************************************************************/
         Console.WriteLine("(Using InvokeGet and IADs) The Parent property of this object is: {0}", 
            de.InvokeGet("parent"));
         
         Console.WriteLine("(Using InvokeGet and IADsUser) Fullname is: {0}\n", de.InvokeGet("FullName"));
         Console.WriteLine("(Using InvokeGet and IADs to get the GUID) GUID is: {0}\n", 
            de.InvokeGet("GUID"));

         // try to get a property that has no values associated with it. 
         // The property would raise an error, but InvokeGet is protected 
         // because Invoke cannot handle errors.
         string strProp = "SeeAlso";
         
         // InvokeGet on an unset attribute can return null. propObj.GetType() then throws
         // NullReferenceException, which the first catch handles.
         try
         {
            object propObj = de.InvokeGet(strProp);
            // The type name decides single or multiple values. One value comes back as a string
            // and several as object[]. Any other type is skipped without output.
            string type = propObj.GetType().ToString(); 

            switch(type)
            {
            case("System.String"):
               Console.WriteLine("(Using InvokeGet and IADsUser) SeeAlso contains one value: {0}", 
                  propObj);
               break;

            case("System.Object[]"):
               Console.WriteLine("(Using InvokeGet and IADsUser) SeeAlso contains multiple values: ");

               Object[] valObjectArray = (Object[])(propObj);
               foreach(Object valObject in valObjectArray)
               {
                  string s1 = (string)valObject;
                  Console.WriteLine("\t{0}", s1);
               }
               break;
            default:
               break;
            }
         }
         catch(NullReferenceException)
         {
            Console.WriteLine("It's likely that the AD attribute associated " + 
               "with this ADSI property ({0}) is not set", 
               strProp);
         }
         catch(Exception e)
         {
            Console.WriteLine(e);
         }


         // Using Invoke and reading multivalued attributes via the IADsUser::SeeAlso propert.
         try
         {
            object invokeObj = ADUserType.InvokeMember("SeeAlso",BindingFlags.GetProperty,
               null, adUser,null);
         
            // As above, an unset SeeAlso can come back as null, and GetType then throws
            // NullReferenceException, which the catch below handles.
            Console.WriteLine("SeelAlso IM Type is: {0}", 
               invokeObj.GetType().ToString());

            string type1 = invokeObj.GetType().ToString(); 

            switch(type1)
            {
            case("System.String"):
               Console.WriteLine("(Using InvokeMember and IADsUser) SeeAlso contains one value: {0}", 
                  invokeObj);
               break;

            case("System.Object[]"):
               Console.WriteLine("(Using InvokeMember and IADsUser) SeeAlso contains multiple values: ");

               Object[] valObjectArray = (Object[])(invokeObj);
               foreach(Object valObject in valObjectArray)
               {
                  string s1 = (string)valObject;
                  Console.WriteLine("\t{0}", s1);
               }
               break;

            default:
               break;
            }
         }
         catch(NullReferenceException)
         {
            Console.WriteLine("It's likely that the AD attribute associated " + 
               "with this ADSI property ({0}) is not set", 
               strProp);
         }
         catch(Exception e)
         {
            Console.WriteLine(e);
         }


         // read ADSI properties using PVC.V and the Value property
         Console.WriteLine("Using PropertyValueCollection.Value property " + 
            "to get the otherTelephone attribute");
         // Enumerating an unset attribute gives no rows, so these loops do not need the null guard
         // used above.
         foreach(string s in de.Properties["otherTelephone"])
         {
            Console.WriteLine("\t{0}",s);
         }

         Console.WriteLine("Using PropertyValueCollection.Value property " + 
            "to get the seeAlso attribute");
         foreach(Object obj in de.Properties["seeAlso"])
         {
            string s1 = (string)obj;
            Console.WriteLine("\t{0}", s1);
         }

         Console.WriteLine("\n");


         /********************************************/ 
         // Invoke Get: Account Stuff
         /********************************************/ 

         /***************************************************************/
         // Read account state using Invoke and ADSI properties       
         /***************************************************************/

         Console.WriteLine("Account disabled (using IG) is: {0}", 
            de.InvokeGet("AccountDisabled"));

         // The cast to int assumes userAccountControl is loaded. A missing value throws
         // NullReferenceException here.
         bool accountDisabled = ((int)(de.Properties["userAccountControl"].Value) & 
            (int)(ADS_USER_FLAG.ADS_UF_ACCOUNTDISABLE) ) != 0;

         Console.WriteLine("Account disabled (using PVC.V) is: {0}", 
            accountDisabled);

         Console.WriteLine("\n{0}",Program.Repeat(10,@"*"));
         /*******************************************************/
         // Read account state using Invoke on the accountLocked
         // attribute which can be set to false by the DC but
         // never to true
         /*******************************************************/

         bool accountLocked1 = ((int)de.Properties["userAccountControl"].Value & 
            (int)(ADS_USER_FLAG.ADS_UF_LOCKOUT)) != 0; 
         
         // The lockout bit in userAccountControl is not kept current by the directory, so it can
         // disagree with IsAccountLocked on the next line.
         Console.WriteLine("Account locked (using PVC.V) claims: {0}",accountLocked1);

         // read lockout state via Invoke
         Console.WriteLine("Account locked (using InvokeGet) properly reports: {0}", 
            de.InvokeGet("IsAccountLocked"));


         // unlock using IADsLargeInteger

         long lockTime = 0;
         try
         {
            // lockoutTime comes back as a COM IADsLargeInteger. A missing attribute makes the cast
            // of a null Value work, so the exception comes from .LowPart and is caught below.
            IADsLargeInteger lLockTime = (IADsLargeInteger)de.Properties["lockoutTime"].Value;
            // LowPart is cast to uint so that a low word with its top bit set is not sign-extended
            // into the high word. For example, HighPart 1 and LowPart 0x80000000 give 0x180000000.
            lockTime = ((uint)lLockTime.LowPart + ((long)lLockTime.HighPart << 32));
            if(lockTime != 0)
            {
               Console.WriteLine("LOCKOUT STATUS {0}",lockTime);

               DateTime baseDate = new DateTime(1601,1,1);
               // lockoutTime counts 100 ns intervals from 1601-01-01 UTC. Adding the ticks of that
               // base date gives a DateTime on the .NET year 1 scale.
               DateTime dcDate = new DateTime(lockTime);

               Console.WriteLine("DC reported time account locked is {0}",
                  dcDate.AddTicks(baseDate.Ticks).ToLocalTime());
            }
            else
            {
               Console.WriteLine("lockoutTime is set to: {0}",lockTime);
            }
         }
         catch(NullReferenceException)
         {
            Console.WriteLine("lockoutTime is not set");
         }

   
         // Writing false to IsAccountLocked unlocks the account by clearing lockoutTime. Writing
         // true is not supported, which is why the call is guarded by the current state.
         if((bool)de.InvokeGet("IsAccountLocked"))
         {
            Console.WriteLine("Unlocking account");

            de.InvokeSet("IsAccountLocked", new object[] {false} );
            de.CommitChanges();
         }

         Console.WriteLine ("Account locked (using InvokeGet) is: {0}", 
            de.InvokeGet("IsAccountLocked"));

         Console.WriteLine("{0}\n",Program.Repeat(10,@"*"));
         /*****************************************************************/
         // Invoke Get: Terminal Svcs Stuff
         /*****************************************************************/ 
         Console.WriteLine("TS User Settings using IG to get");

         Console.WriteLine("TS Profile Path: {0}", de.InvokeGet("TerminalServicesProfilePath")); 
         Console.WriteLine("TS Home Directory: {0}", de.InvokeGet("TerminalServicesHomeDirectory"));
         Console.WriteLine("TS Home Drive: {0}", de.InvokeGet("TerminalServicesHomeDrive"));
         // AllowLogon comes back as an integer flag, so it is converted for display.
         Console.WriteLine("Allow Logon to term. server: {0}",Convert.ToBoolean(de.InvokeGet("AllowLogon"))); 
      }// end Invoked Method Get

      ///<summary>
      ///<para> This method sets properties using the InvokeMember, InvokeSet,
      ///and the Invoke methods. It also sets properites using DirectoryEntry
      ///and the DirectoryEntry collections (e.g., Properties, Children).     
      ///</para>
      ///</summary>
      ///<param name="de">DirectoryEntry to change/</param>
      ///<returns> </returns>
      ///<ExternalCompany>Microsoft Windows XP Build 2600</ExternalCompany> 
      public static void InvokeSetExp(DirectoryEntry de)
      {
         /************************************************************/
         // Simple Invoke Set examples
         /************************************************************/

         // option 1
         object adUser = de.NativeObject;
         // The FullName set through the native object writes to displayName, which is why the next
         // check reads displayName.
         Type ADUserType = adUser.GetType();


         ADUserType.InvokeMember("FullName",BindingFlags.SetProperty,
            null,adUser,new object[] {"Jordan Example IM"});

         de.CommitChanges();
      
         // display values of properties
         DisplayVals(de, "displayName" , "FullName property set by " + 
            "InvokeMember is: ");

         // option 2: Set DE properties
         de.Properties["displayName"].Value = "Jordan Example PVC.V";
         de.CommitChanges();
         DisplayVals(de,"displayName","Set by the PropertyValueCollection.Value property: ");


         // option 3 Set properties using Invoke. This rather lame because 
         // the properties can easily be set using PVC.V as shown above. 
         de.InvokeSet("FullName",new object[] {"Jordan Example IS"}); 
         de.CommitChanges();
         DisplayVals(de,"displayName", "The FullName property set by InvokeSet: ");

         de.InvokeSet("SeeAlso",new object[]{ 
                         "CN=office1,OU=furniture,DC=FABRIKAM,DC=COM"});
         de.CommitChanges();
         DisplayVals(de,"seeAlso", 
                       "The SeeAlso property set (single value) by InvokeSet:",true);

         object[] cnArray = new object[] {
                        "CN=office1,OU=furniture,DC=fabrikam,DC=com",
                        "CN=desk1,OU=furniture,DC=fabrikam,DC=com"};

         // The array is wrapped in another object[] so that it is passed as one multivalued
         // argument rather than spread out as separate arguments.
         de.InvokeSet("SeeAlso", new object[] {cnArray});
         de.CommitChanges();
         DisplayVals(de,"seeAlso", 
                    "The SeeAlso property set (multiple values by InvokeSet:",true);

         // option 4 Set properties using Invoke and Object[] array; this is 
         // only for the summary, the array is not necessary for a single value attribute.
         object[] snArray = new object[] {
                        "CN=office1,OU=furniture,DC=fabrikam,DC=com",
                        "CN=chair1,OU=furniture,DC=fabrikam,DC=com"};

         ADUserType.InvokeMember("SeeAlso",BindingFlags.SetProperty,
            null,adUser,new object[] {snArray});
         de.CommitChanges();
         DisplayVals(de,"seeAlso", "SeeAlso property multiple values set by " + 
            "InvokeMember:", true);

         /************************************************************/ 
         // Use DE collection, PVC to set ADSI properties
         /************************************************************/
         de.Properties["seeAlso"].Add("CN=desk1,OU=furniture,DC=fabrikam,DC=com");
             
         de.CommitChanges();
         DisplayVals(de,"seeAlso","Set one additional value using the " + 
            "PropertyValueCollection.Add method:",true);

         // bulk up the SeeAlso attribute.
         de.Properties["seeAlso"].AddRange(new Object[]{ 
           "CN=couch1,OU=furniture,DC=fabrikam,DC=com",
           "CN=lamp1,OU=furniture,DC=fabrikam,DC=com"});

         de.CommitChanges();
         DisplayVals(de,"seeAlso",
            "Set multiple values using the PropertyValueCollection.AddRange method:",
            true);

         // Contains compares the exact string. The stored values use lower-case "fabrikam,DC=com",
         // so this upper-case form may report false.
         bool contains = de.Properties["seeAlso"].Contains(
            "CN=couch1,OU=furniture,DC=FABRIKAM,DC=COM"); 
         Console.WriteLine("CN=couch1,OU=furniture,DC=FABRIKAM,DC=COM is present = {0}",
            contains);


         // Insert needs an index within the current count of values, which here must be at least
         // 2.
         de.Properties["seeAlso"].Insert(2,"CN=lamp2,OU=furniture,DC=fabrikam,DC=com");
         de.CommitChanges();
         DisplayVals(de,"seeAlso", 
            "Set one additional value using the PropertyValueCollection.Insert method:",
            true);
      


         de.Properties["seeAlso"].Remove("CN=lamp2,OU=furniture,DC=fabrikam,DC=com");
         de.CommitChanges();

         DisplayVals(de,"seeAlso",
            "Remove a value using the PropertyValueCollection.Remove method:",
            true);
      

         /*****************************************************/
         // Disable, then enable account
         /*****************************************************/
         int userAccountControl = (int)de.Properties["userAccountControl"].Value;
         // The OR sets the disable bit and leaves the other flags as they are.
         de.Properties["userAccountControl"].Value = 
            userAccountControl | (int)ADS_USER_FLAG.ADS_UF_ACCOUNTDISABLE;
         de.CommitChanges();
         bool accountDisabled = ((int)de.Properties["userAccountControl"].Value & 
            (int)(ADS_USER_FLAG.ADS_UF_ACCOUNTDISABLE)) != 0;

         // Nothing has changed since the previous commit, so this commit writes nothing new.
         de.CommitChanges();

         Console.WriteLine("\nAccount disabled (using PVC.V to set and get) is: {0}", 
            accountDisabled);

         de.InvokeSet("AccountDisabled",new object[] {false});
         de.CommitChanges();
         Console.WriteLine("Account disabled (using IS to set and IG to get) is: {0}", 
            de.InvokeGet("AccountDisabled"));

         /*****************************************************************/
         // Terminal Svcs Stuff
         /*****************************************************************/ 

         de.InvokeSet("TerminalServicesProfilePath", new object[] {@"c:\tsProfilesHome"});
         de.InvokeSet("TerminalServicesHomeDirectory", new object[] {@"\\tsServer01\tsHome\jordane"}); 
         de.InvokeSet("TerminalServicesHomeDrive", new object[] {@"Y:"});
         // AllowLogon is written as an integer, with false giving 0.
         de.InvokeSet("AllowLogon", new object[] {Convert.ToInt16(false)});
         // The four Terminal Services values go into one blob, and a single commit writes them
         // all.
         de.CommitChanges();

         Console.WriteLine("\nTS User Settings set using IS to put");

         Console.WriteLine("TS Profile Path is: {0}", de.InvokeGet("TerminalServicesProfilePath")); 
         Console.WriteLine("TS Home Directory: {0}", de.InvokeGet("TerminalServicesHomeDirectory"));
         Console.WriteLine("TS Home Drive: {0}", de.InvokeGet("TerminalServicesHomeDrive"));
         Console.WriteLine("Allow Logon to term. server: {0}",Convert.ToBoolean(de.InvokeGet("AllowLogon")));


      }// end Invoked Method Set examples

      /// <summary>
      /// <para>This method displays the supplied avname passed to it.</para>
      /// <para>This method catches a few exceptions.  For example, an
      /// exception is thrown if the AD attribute is supported in the 
      /// schema is not.</para>
      /// </summary>
      /// <param name="de">DirectoryEntry passed to method.</param>
      /// <param name="attributeName">The name of the attribute being queried.</param>
      /// <param name="description">A string describing the result set.</param>
      /// <returns></returns>
      private static void DisplayVals(DirectoryEntry de, 
         string attributeName, string description)
      {
         // Catches the usual failures of a single-valued read, so that one unset or unsupported
         // attribute does not stop the sample.
         try
         {
            string strAttrVal = de.Properties[attributeName].Value.ToString();
            Console.WriteLine("({0}) {1}: {2}",attributeName, 
               description, strAttrVal);
         }
         catch(COMException e)
         {
            Console.WriteLine(e.ToString());
         }
         catch(NullReferenceException)
         {
            Console.WriteLine("It's likely that the AD attribute " +
               "({0}) is not set",attributeName);
         }
         catch(InvalidOperationException e)
         {
            Console.WriteLine(e.ToString());
         }
         catch(NotSupportedException e)
         {
            Console.WriteLine(e.ToString());
         }
         catch(Exception e)
         {
            Console.WriteLine("{0}", e);
         }
      }// end DisplayVals

      /// <summary>
      /// <para> This member overload the other DisplayVals so 
      /// that it can handle multivalued attributes. </para> 
      /// </summary>
      /// <param name="de">Supplied DirectoryEntry.</param>
      /// <param name="attributeName">Name of attribute to display</param>
      /// <param name="multiValued">true if attribute is multivalued</param>
      /// <returns></returns>
      private static void DisplayVals(DirectoryEntry de, string attributeName, 
         string description, bool multiValued)
      {
         Console.WriteLine("({0}) {1}",attributeName,description); 
        
         // The multiValued flag is not read. This overload always lists every value and prints
         // nothing when the attribute is empty.
         foreach(string s in de.Properties[attributeName])
         {
            Console.WriteLine("\t{0}",s);
         }
      }// end display vals

   }// end class InvokeMethods
}// and namespace
