/*
 * Holds Robject instances both in a string-keyed dictionary and in an ordered list.
 */
namespace Brimeto.Technology.Rkit {
  using System.Collections.Generic;

  struct ObjectData {
    public Dictionary<string, Robject> ObjectHash;
    public List<Robject> ObjectList;
  }
}
