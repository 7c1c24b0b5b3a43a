using System;
using System.DirectoryServices;

namespace elmeRex  
{ 
   /// <summary>
   /// Lists tombstones under the Deleted Objects container. de is expected to point at that
   /// container.
   /// </summary>
   class TombStoneSrch
   { 
      /// <summary>
      /// To query the tombstone objects inside the deleted 
      /// objects container, use the following filter expressions.
      ///
      /// All leaf class objects: isDeleted=TRUE &
      ///                         !objectClass=nTDSConnection 
      ///                         &!objectClass=container 
      ///                         &!objectClass=domainDNS 
      ///                         &!objectClass=configuration 
      ///
      /// The LastKnownParent attribute holds the dn of the parent prior to the 
      /// deletes.
      ///
      /// The container GUID format.
      /// The container GUID format specifies paths' using the following sytax 
      /// to access objects by their globally unique IDentifier (GUID): 
      /// ADsPath = LDAP://<original RDN name>\OADEL:<previous objectGUID string>,
      /// <dn of current location>
      /// </summary>
      /// <param name="de">Supplied DirectoryEntry.</param>
      /// <returns></returns>
      public static void deletedObjs(DirectoryEntry de)
      {
         // taken from the server docs; do not use 
         // other bind types. Fast is also supported.
         de.AuthenticationType = AuthenticationTypes.FastBind;

         // Only FastBind or plain bind work against Deleted Objects, because a normal bind to a
         // deleted object fails.
         DirectorySearcher srch = new DirectorySearcher(de);

         srch.Filter = "isDeleted=TRUE";
         // OneLevel lists the tombstones directly under the container. The container itself may
         // also come back, and it is handled below.
         srch.SearchScope = SearchScope.OneLevel;
         
         // Could also use the samAccountName attribute, but new
         // object has the same samAccountName.
         string[] props = new string[]{
                       "lastknownparent", "whencreated","whenchanged"};
         srch.PropertiesToLoad.AddRange(props);


         // Tombstone must be set, or the server does not return deleted objects at all.
         srch.Tombstone = true;

         Console.WriteLine("Objects in the deleted objects container");

         Console.WriteLine("New Relative Distinguished Name (RDN) is:");
         string RDN = @"LDAP://<original RDN name>\OADEL:<previous objectGUID string>,<dn of current location>"; 
         Console.WriteLine(RDN);
         Console.WriteLine(Program.Repeat(RDN.Length,"_")+"\n");
         using(SearchResultCollection reader = srch.FindAll())
         {
            foreach(SearchResult result in reader)
            {
               // do not enumerate or print in object 
               // tree to this sample doesn't make loads
               // of objects in the deleted items container
               if(result.Path.ToLower() == de.Path.ToLower())
               {
                  Console.WriteLine("Deleted Objects Container:");
                  Console.WriteLine("ADsPath: {0}\n",result.Path);
               }
               else
               {
                  Console.WriteLine("ADsPath: {0}", result.Path);
                  // Indexing [0] assumes that lastknownparent and whencreated were loaded. A
                  // tombstone without them throws here.
                  Console.WriteLine("LastKnownParent:\t{0}",
                     result.Properties["lastknownparent"][0]);
                  Console.WriteLine("WhenCreated (GMT):\t{0}",
                     result.Properties["whencreated"][0]); 

                  // DateTime.Parse uses the current culture, so the date format of the machine
                  // affects the result.
                  DateTime GMTDate = DateTime.Parse(
                     result.Properties["whencreated"][0].ToString()); 

                  // The value is shifted by a fixed −5 hours with no daylight-saving rule, and
                  // then passed through ToLocalTime as well.
                  Console.WriteLine("WhenCreated (EST):\t{0}\n",
                     GMTDate.ToUniversalTime().AddHours(-5).ToLocalTime());
               }
            }// end each reader
         }// end using searcher
      }// end tombstone
   }// end class TombStoneSrch
}// end namespace
