/*
 * Lists the kinds of attribute domain; GetValueType returns Bad when no grammar entry defines the
 * object.
 */
namespace Brimeto.Technology.Rkit {
  /// <summary>
  /// Robject value types.
  /// </summary>
  public enum ValueType {
    Nil = 0,
    Int = 1,
    Keyword = 2,
    Double = 3,
    String = 4,
    Pointer = 5,
    Name = 6,
    Reference = 7,
    Function = 8,
    Pfunction = 9,
    List = 10,
    Tuple = 11,
    Multiform = 12,
    Bad = 13
  }
}
