/*
 * Renders an object subtree in two forms. ToString writes an indented, readable block for each
 * object, listing its non-runtime attributes and nested children. AttributeToBytes produces the
 * typed value part that ToBytes writes after each attribute header. A static flag carried across
 * the recursive calls decides where blank lines separate blocks, and FormatStringValue escapes
 * string values for the text form.
 */
namespace Brimeto.Technology.Rkit {
  using System.Collections.Generic;
  using System.Globalization;
  using System.Text;

  public partial class Robject  {
    /// <summary>
    /// The flag is static, so it is shared by all Robject instances and keeps its value between
    /// calls; since every block ends by setting it, any later print starts with an empty line.
    /// </summary>
    private static bool _addSeparator;

    /// <summary>
    /// Outputs this object in readable text format to string builder.
    /// </summary>
    /// <param name="stringBuilder">The output string builder</param>
    public void ToString(StringBuilder stringBuilder) {
      ToString(stringBuilder, 0);
    }

    /// <summary>
    /// Outputs this object in readable text format to string builder.
    /// </summary>
    /// <param name="stringBuilder">The output string builder</param>
    /// <param name="level">LEvel to add spaces to the beginning</param>
    private void ToString(StringBuilder abilder, int level) {
      // Each level adds four spaces: at level 2 the header and braces get 8 spaces and the
      // attribute lines get 12.
      string space = "".PadLeft(level * 4);
      string space2 = "".PadLeft((level + 1) * 4);

      if (_addSeparator) {
        abilder.AppendLine();
      }

      // The header puts type and name on one line and the opening brace on the next, both at the
      // object's indent.
      abilder.AppendLine(string.Format("{0}{1} {2}\n{0}{{", space, Type, Name));

      // Save attributes
      if (Attributes != null) {
        foreach (KeyValuePair<string, List<object>> kv in Attributes) {
          string type = kv.Key;
          var values = kv.Value;
          ValueType valueType = GetValueType(type);

          // Runtime attributes are left out of the text form.
          if (!IsRuntime(type)) {
            string  formatStr;

            // String values are quoted and escaped, while other types print bare.
            if (valueType == ValueType.String) {
              formatStr = "{0}{1} = \"{2}\";";
            }
            else {
              formatStr = "{0}{1} = {2};";
            }

            // With more than one value, each value gets its own line under the same lowercased
            // name; for example, values 1 and 2 of "Size" print "size = 1;" and "size = 2;". A
            // single value prints element 0.
            if (values.Count > 1) {
              // Repeatable attributes
              if (valueType == ValueType.String) {
                foreach (object v in values) {
                  string value = v as string;
                  abilder.AppendLine(string.Format(formatStr, space2, type.ToLowerInvariant(),
                    FormatStringValue(value)));
                }
              }
              else {
                foreach (object v in values) {
                  // Invariant culture makes doubles print with a period as decimal separator,
                  // whatever the current culture.
                  abilder.AppendLine(string.Format(CultureInfo.InvariantCulture,
                    formatStr, space2, type.ToLowerInvariant(), v));
                }
              }
            }
            else {
              // Non repeatable attributes
              if (valueType == ValueType.String) {
                var value = values[0] as string;

                abilder.AppendLine(string.Format(formatStr, space2, type.ToLowerInvariant(),
                    FormatStringValue(value)));
              }
              else {
                abilder.AppendLine(string.Format(CultureInfo.InvariantCulture,
                    formatStr, space2, type.ToLowerInvariant(), values[0]));
              }
            }
          }
        }
        // When attributes are present, the first child is preceded by an empty line; without them,
        // it follows the opening brace directly.
        _addSeparator = true;
      }
      else {
        _addSeparator = false;
      }

      if (ChildList != null) {
        foreach (Robject child in ChildList) {
          child.ToString(abilder, level + 1);
        }
      }

      abilder.AppendLine(string.Format("{0}}};", space));
      // Setting the flag after the closing brace separates this block from the next sibling.
      _addSeparator = true;
    }

    /// <summary>
    /// Converts the specified attribute list to byte array
    /// </summary>
    /// <param name="bytes">Byte list</param>
    /// <param name="ar">Attribute list</param>
    /// <param name="type">Type of attribute (used for speedups)</param>
    private void AttributeToBytes(List<byte> bytes, ValueType type, string key, List<object> values) {
      int  i;
      int   index;

      // Each branch writes a one-letter type tag and then the values from last to first, each
      // followed by a space. Compound types write no tag of their own but re-enter with a matching
      // sub-domain's type.
      if (type == ValueType.String) {
        bytes.AddRange(Encoding.Default.GetBytes("S"));
        for (i = values.Count - 1; i >= 0; i--) {
          // String-like values (S, K, F, P, N, R) are written as their index in the resource
          // string table.
          index = Resource.ResourceStrings.IndexOf((string) values[i], 1);
          bytes.AddRange(Encoding.Default.GetBytes($"{index} "));
        }
      }
      else if (type == ValueType.Double) {
        bytes.AddRange(Encoding.Default.GetBytes("D"));

        // Example: doubles [1.5, 2] give "D2 1.5 ", the reverse of their stored order.
        for (i = values.Count - 1; i >= 0; i--) {
          double   value = (double) values[i];
          // G15 with invariant culture keeps up to 15 significant digits and a period as
          // separator.
          bytes.AddRange(Encoding.Default.GetBytes(value.ToString("G15", CultureInfo.InvariantCulture) + " "));
        }
      }
      else if (type == ValueType.Int) {
        bytes.AddRange(Encoding.Default.GetBytes("I"));

        for (i = values.Count - 1; i >= 0; i--) {
          bytes.AddRange(Encoding.Default.GetBytes($"{ (int) values[i] } "));
        }
      }
      else if (type == ValueType.Keyword) {
        bytes.AddRange(Encoding.Default.GetBytes("K"));
        for (i = values.Count - 1; i >= 0; i--) {
          index = Resource.ResourceStrings.IndexOf((string) values[i], 1);
          bytes.AddRange(Encoding.Default.GetBytes($"{index} "));
        }
      }
      else if (type == ValueType.Function || type == ValueType.Pfunction) {
        if (type == ValueType.Function) {
          bytes.AddRange(Encoding.Default.GetBytes("F"));
        }
        else {
          bytes.AddRange(Encoding.Default.GetBytes("P"));
        }

        for (i = values.Count - 1; i >= 0; i--) {
          index = Resource.ResourceStrings.IndexOf((string) values[i], 1);
          bytes.AddRange(Encoding.Default.GetBytes($"{index} "));
        }
      }
      else if (type == ValueType.Name) {
        bytes.AddRange(Encoding.Default.GetBytes("N"));
        for (i = values.Count - 1; i >= 0; i--) {
          index = Resource.ResourceStrings.IndexOf((string) values[i], 1);
          bytes.AddRange(Encoding.Default.GetBytes($"{index} "));
        }
      }
      else if (type == ValueType.Reference) {
        bytes.AddRange(Encoding.Default.GetBytes("R"));
        for (i = values.Count - 1; i >= 0; i--) {
          index = Resource.ResourceStrings.IndexOf((string) values[i], 1);
          bytes.AddRange(Encoding.Default.GetBytes($"{index} "));
        }
      }
      else if (type == ValueType.Multiform) {
        // The whole value list is checked against the tested alternatives in order; the first
        // match decides the type used to write it, and if none matches nothing is written.
        Domain[]   domainArray = Objects.Attributes[key].Domain.IntParam as Domain[];

        for (i = 0; domainArray != null && i< domainArray.Length - 1; i++) {
          // Multiform values are recursive (i.e. one multiform attritbutes may
          // have another multiform attribute inside it)
          if (MatchDomain(domainArray[i], key, values, out _)) {
            AttributeToBytes(bytes, domainArray[i].Type, key, values);
            return;
          }
        }
      }
      else if (type == ValueType.Tuple) {
        Domain[]   domainArray = Objects.Attributes[key].Domain.IntParam as Domain[];

        for (i = 0; domainArray != null && i< domainArray.Length - 1; i++) {
          // Tuple values are recursive (i.e. one multiform attritbutes may
          // have another multiform attribute inside it)
          if (MatchDomain(domainArray[i], key, values, out var d2)) {
            // d2 is the domain that MatchDomain reports as matched, and its type drives the
            // recursive call.
            AttributeToBytes(bytes, d2.Type, key, values);
            return;
          }
        }
      }
      else if (type == ValueType.List) {
        // A List attribute is written with its element domain's type once that domain matches the
        // value list.
        Domain d = Objects.Attributes[key].Domain.IntParam as Domain;

        // Multiform values are recursive (i.e. one multiform attritbutes may
        // have another multiform attribute inside it)

        for (i = 0; d != null && i < values.Count; i++) {
          if (MatchDomain(d, key, values, out _)) {
            AttributeToBytes(bytes, d.Type, key, values);
            return;
          }
        }
      }
    }

    private string FormatStringValue(string value) {
      // Backslashes are escaped first so that the backslashes added for quotes and newlines are
      // not doubled; a"b followed by a newline becomes a\"b\n.
      return value.Replace(@"\", @"\\").Replace("\"", "\\\"").Replace("\n", "\\n");
    }

  }
}
