/*
 * Immutable record of a type name, a type and an int of flags, set once by the constructor.
 */
namespace Brimeto.Technology.Rkit
{
  public class ChildList
  {
    public string TypeName { get; }
    public string Type { get; }
    public int Flags { get; }

    public ChildList(string typeName, string type, int flags)
    {
      TypeName = typeName;
      Type = type;
      Flags = flags;
    }
  }
}
