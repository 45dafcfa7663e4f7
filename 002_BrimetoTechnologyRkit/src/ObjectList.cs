/*
 * Immutable entry holding a type, name, alias and flags. The constructor turns the given attribute
 * and child arrays into dictionaries keyed by each entry's Type, so Parser can look attributes up
 * by name. A null array leaves the matching dictionary property null rather than empty.
 */
using System;
using System.Collections.Generic;

namespace Brimeto.Technology.Rkit
{
  public class ObjectList
  {
    public string Type { get; }
    public string Name { get; }
    public string Alias { get; }
    public int Flags { get; }
    public Dictionary<string,AttributeList> Attributes { get; }
    public Dictionary<string,ChildList> Children { get; }

    public ObjectList(string type, string name, string alias, int flags,
                      AttributeList[] attributes, ChildList[] children)
    {
      Type = type;
      Name = name;
      Alias = alias;
      Flags = flags;
      if (attributes != null)
      {
        Attributes = new Dictionary<string, AttributeList>(attributes.Length);
        foreach (AttributeList list in attributes)
          Attributes[list.Type] = list;
      }
      if (children != null)
      {
        Children = new Dictionary<string, ChildList>(children.Length);
        foreach (ChildList list in children)
          Children[list.Type] = list;
      }
    }
  }
}
