/*
 * Immutable value description. Parser.MatchDomain reads IntParam as one Domain for List types and
 * as a Domain array for Multiform and Tuple.
 */
namespace Brimeto.Technology.Rkit
{
  public class Domain
  {
    public ValueType Type { get; }
    public object IntParam { get; }
    public string AttributeType { get; }
    public string Name { get; }

    public Domain(ValueType type, object intParam, string attributeType, string name)
    {
      Type = type;
      IntParam = intParam;
      AttributeType = attributeType;
      Name = name;
    }
  }
}
