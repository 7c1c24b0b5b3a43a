using System.DirectoryServices;

namespace elmeRex  
{
   /// <summary>
   /// Sets which parts of the security descriptor the entry loads.
   /// </summary>
   class deConfig
   { 
    /// <summary>
    /// Reading the SACL needs the auditing privilege on the caller, or the load of the descriptor
    /// fails. Call this before ObjectSecurity is first read.
    /// </summary>
    public static void GetSACL(DirectoryEntry de)
    {
      // request the SACL along with the owner, group and DACL
      de.Options.SecurityMasks = 
        SecurityMasks.Owner |
        SecurityMasks.Group |
        SecurityMasks.Dacl |
        SecurityMasks.Sacl;
    }
   }
}
