/*
 * Serializes an object subtree as compact text: an O header with type and name written as resource
 * string indices, then each non-runtime attribute that holds a value list, then every child in
 * order, then a closing o.
 */
namespace Brimeto.Technology.Rkit {
  using System.Collections.Generic;
  using System.Text;

  public partial class Robject {
    /// <summary>
    /// Converts the specified parseable Object to byte array
    /// </summary>
    public void ToBytes(List<byte> bytes) {
      // Save object type's name index
      var index = Resource.ResourceStrings.IndexOf(Type, 1);
      var name = Resource.ResourceStrings.IndexOf(Name, 1);

      // Example: type index 3, name index 5, one non-repeatable int attribute at index 7 holding
      // 10 and no children give "O3 5 a7 I10 o".
      bytes.AddRange(Encoding.Default.GetBytes(
        $"O{index} {name} "));

      // Save attributes
      if (Attributes != null) {
        foreach (var kv in Attributes) {
          ValueType type = GetValueType(kv.Key);

          if (!IsRuntime(kv.Key) && IsDefined(kv.Key)) {
            index = Resource.ResourceStrings.IndexOf(kv.Key);

            // Repeatable attributes also record their value count before the typed values.
            if (IsRepeatable(kv.Key)) {
              bytes.AddRange(Encoding.Default.GetBytes($"A{index} {kv.Value.Count} "));
            }
            else {
              bytes.AddRange(Encoding.Default.GetBytes($"a{index} "));
            }
            AttributeToBytes(bytes, type, kv.Key, kv.Value);
          }
        }
      }

      // Save child objects
      if (ChildList != null) {
        foreach (Robject child in ChildList) {
          child.ToBytes(bytes);
        }
      }

      // End of object
      bytes.AddRange(Encoding.Default.GetBytes("o"));
    }
  }
}
