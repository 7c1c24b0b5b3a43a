using System.IO;
using System;
using System.DirectoryServices; 


namespace elmeRex
{ 
   /// <summary>
   /// DirSync snapshot and delta. The first call saves a cookie, and the second call returns only
   /// what changed since that cookie.
   /// </summary>
   class DirSynch
   { 
      /// <summary>
      /// This sample captures a snap shot of object and object attribute changes.
      /// The sample captures the cookie, stores that cookie, and applies the 
      /// cookie with the next search to obtain 
      /// the DirSynch results to Console.
      /// </summary>
      /// <param name="de">Supplied directory entry used to search.</param>
      public static void DirSyncSnapShot(DirectoryEntry de)
      {
         DirectorySearcher srch = new DirectorySearcher(de);
         // DirSync searches usually need to start at the root of a naming context and run with
         // replication rights.
         srch.Filter = "ou=tech*";
         srch.SearchScope = SearchScope.Subtree; 
         srch.DirectorySynchronization = 
            new DirectorySynchronization();


         Console.WriteLine("The OUs within scope for this synch. search are:");
         // Every result has to be enumerated before the cookie is read, because the cookie only
         // moves forward once the results are read.
         using(SearchResultCollection src = srch.FindAll())
         {
            foreach(SearchResult sr in src)
            {
               Console.WriteLine("\t{0}",sr.Path);
            }
         }
             
         /* Store the cookie bytes in a binary file */
         File.WriteAllBytes("ADSync.data", 
            srch.DirectorySynchronization.GetDirectorySynchronizationCookie());
      } // end DirSyncSnapShot
 
      /// <summary>
      /// Returns true when at least one changed object came back, and false when nothing changed.
      /// ReadAllBytes throws if no snapshot has been saved.
      /// </summary>
      public static bool DirSyncChanges(DirectoryEntry de)
      {
         bool snapshot = false; 
         /* Read the stored cookie bytes from the binary file */
         byte[] cookie = File.ReadAllBytes("ADSync.data");

         DirectorySynchronization dirsync = 
            new DirectorySynchronization(cookie);
         // ObjectSecurity option retrieves ACL changes as well as other changes
         dirsync.Option = 
            DirectorySynchronizationOptions.ObjectSecurity;

         DirectorySearcher src = new DirectorySearcher(de);
         // The same filter as the snapshot, so only changes to the OUs it found are reported.
         src.Filter = "ou=tech*";

         src.DirectorySynchronization = dirsync;

         // The new cookie is not saved again here, so each run reports changes relative to the
         // original snapshot.
         using(SearchResultCollection res = src.FindAll())
         {
            // the result set may contain multiple objects and 
            // each respective object may have multiple attributes.  
            foreach(SearchResult sr in res)
            {
               snapshot = true;
               ResultPropertyCollection propColl = sr.Properties;

               Console.WriteLine("adsPath of created or changed object: {0}\n", sr.Path);
               Console.WriteLine("New or changed attributes\n");

               //Depaginate through the result set of attributes
               foreach(string strKey in propColl.PropertyNames) 
               { 
                  // only display new values; do not display known values.
                  // Object for this application could be to obtain all chagnes to an OU and
                  // replicate the OU across domains.
                  string key = strKey.ToLower();
               
                  // These keys come back on every DirSync row whether or not they changed, so they
                  // are skipped.
                  switch(key)
                  {
                  case("objectguid"):
                     continue;
                  case("adspath"):
                     continue; 
                  case("instancetype"):
                     continue;          
                  case("distinguishedname"):
                     continue;     
                  default:
                     break;
                  }

                  // print attribute name
                  Console.Write(strKey);
               
                  // depagenate through values of the attribute
                  foreach(object r in propColl[strKey]) { 
                     // print values of each attribute
                     Console.WriteLine(": {0}", r); 
                  }// next value 
               } // next attribute 

               Console.WriteLine("\n{0}\n",Program.Repeat(10,"-")); 
            }// next res
         } // end using SearchResultCollection
         return(snapshot);
      } // end DirSyncChanges
   }// end DirSync
}// end namespace
