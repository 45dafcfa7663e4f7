/*
 * Immutable record set once by its constructor: a type string, a Domain describing allowed values,
 * an int of flags, and default values as int, double and string. ObjectList indexes these records
 * by Type.
 */
namespace Brimeto.Technology.Rkit
{
  public class AttributeList
  {
    public string Type { get; }
    public Domain Domain { get; }
    public int Flags { get; }
    public int DefaultInt { get; }
    public double DefaultDouble { get; }
    public string DefaultString { get; }

    public AttributeList(string type, Domain domain, int flags,
      int defaultInt, double defaultDouble, string defaultString)
    {
      Type = type;
      Domain = domain;
      Flags = flags;
      DefaultInt = defaultInt;
      DefaultDouble = defaultDouble;
      DefaultString = defaultString;
    }
  }
}
