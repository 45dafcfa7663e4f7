/*
 * Power-of-two int constants, so several can be combined into one flags value with bitwise OR.
 */
namespace Brimeto.Technology.Rkit
{
  public class Aflag
  {
    public const int None        = 0;
    public const int Obligatory  = 1;
    public const int Repeatable  = 2;
    public const int Dynamic     = 4;
    public const int Runtime     = 8;
    public const int Hasdefault  = 16;
  }
}
