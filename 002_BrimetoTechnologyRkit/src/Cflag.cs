/*
 * Power-of-two int constants that combine bitwise into one flags value.
 */
namespace Brimeto.Technology.Rkit
{
  public class Cflag
  {
    public const int None       = 0;
    public const int Obligatory = 1;
    public const int Repeatable = 2;
    public const int Any        = 4;
  }
}
