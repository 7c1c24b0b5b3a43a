// Stand-in for Active Directory and ADSI: the ActiveDs interop types that the samples use. ADSI hands
// lockoutTime and pwdLastSet out as IADsLargeInteger.
namespace ActiveDs
{
   public interface IADsLargeInteger
   {
      int HighPart { get; set; }
      int LowPart { get; set; }
   }

   public enum ADS_USER_FLAG
   {
      ADS_UF_ACCOUNTDISABLE = 0x2,
      ADS_UF_LOCKOUT = 0x10
   }

   internal class LargeInteger : IADsLargeInteger
   {
      public long Value;

      public LargeInteger(long value)
      {
         Value = value;
      }

      public int HighPart
      {
         get { return (int)(Value >> 32); }
         set { Value = ((long)value << 32) | (uint)LowPart; }
      }

      public int LowPart
      {
         get { return (int)Value; }
         set { Value = ((long)HighPart << 32) | (uint)value; }
      }
   }
}
