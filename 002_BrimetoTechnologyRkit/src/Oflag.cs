/*
 * Power-of-two int constants from 0 to 256. Each sets one bit, so any mix combines with bitwise OR
 * into a single flags int.
 */
namespace Brimeto.Technology.Rkit
{
  public class Oflag
  {
    public const int None = 0;
    public const int Runtime = 1;
    public const int Nameobligatory = 2;
    public const int Nameforbidden = 4;
    public const int Duplicate = 8;
    public const int Unique = 16;
    public const int Childonly = 32;
    public const int Savelocation = 64;
    public const int Findcache = 128;
    public const int Hidden = 256;
  }
}
