using System;
using System.DirectoryServices;

namespace elmeRex  
{
   /// <summary>
   /// A virtual list view search. It needs a sort order, and the server rejects a VLV search
   /// without one.
   /// </summary>
   class VLVSrch
   { 
      /// <summary> 
      /// <para>This sample demonstrates how to use the VLV control</para>
      /// to search inside a domain partition.  The search examines  
      /// the objects in the straight container. There will 
      /// be one result returned per page. To page through the 
      /// results, add and or decrement the .AfterCount property. 
      /// Also see sorting derivative. Change the filter or DirectoryEntry .Path 
      /// values as needed.
      /// </summary> 
      /// <param name="de">DirectoryEntry supplied for search.</param> 
      /// <returns></returns>
      public static void VLVDemo(DirectoryEntry de)
      { 

         // The search runs under de, so the entry's path and credentials set the scope.
         DirectorySearcher srch = new DirectorySearcher( de ); 
         // other option for filter: objectCategory=person
         srch.Filter = "(objectClass=user)"; 

         //Need to sort by an attribute. That attribute
         // should be indexed to enhance performance.  
         // If the attribute is not indexed, all the appropriate
         // objects are read (causing network bandwidth issues)
         // and then sorting occurs at the client.  
         SortOption sort = new SortOption("name", 
             SortDirection.Ascending);

         // The VLV offset and target work on this sort order, and Target is matched against name.
         srch.Sort = sort; 

         // Structure to hold results
         DirectoryVirtualListView vlv=new DirectoryVirtualListView();

         // Only one result needs to show at a time.
         vlv.BeforeCount = 0;   
      
         // to page forward through the results, increment.
         vlv.AfterCount = 2;

         // To start at a particular value, use target
         vlv.Target = "Emma";  
      
         // With BeforeCount 0 and AfterCount 2, a page holds the target entry and up to two
         // entries after it, so at most three results.
         srch.VirtualListView = vlv;

         // execute call to Ads
         using(SearchResultCollection allResults = 
            srch.FindAll()) 
         { 
            // enumerate to collect results 
            foreach(SearchResult theResult in allResults) 
            { 
               // distinguishedName is assumed to be present, and indexing [0] throws when it is
               // missing.
               Console.WriteLine("dn:{0}",theResult.Properties["distinguishedName"][0]);
            } //end foreach 
         }// end using SearchResultCollection
      } // end VLVDemo

   }// end class VLVSrch
}// end namespace
