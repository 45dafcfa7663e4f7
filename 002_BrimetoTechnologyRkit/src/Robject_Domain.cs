/*
 * Decides whether an attribute value fits a grammar domain, recursing through compound domains.
 * List checks its element domain, Tuple checks a collection position by position, and Multiform
 * tries its own name and then each alternative. Among simple domains only Name, Keyword and one
 * integer case can succeed.
 */
namespace Brimeto.Technology.Rkit {
  using System;
  using System.Collections.Generic;
  using System.Linq;

  public partial class Robject {
    /// <summary>
    /// This function checks if the 'value' matches to the 'type' domain attribute
    /// </summary>
    /// <param name="domain">Type domain</param>
    /// <param name="key">Attribute key</param>
    /// <param name="value">Attribute value</param>
    /// <param name="matchedDomain">Matched domain</param>
    /// <returns></returns>
    private bool MatchDomain(Domain domain, string key, object value, out Domain matchedDomain) {
      var result = false;

      switch (domain.Type) {
      case Brimeto.Technology.Rkit.ValueType.List: {
        // single list
        result = MatchDomain(domain.IntParam as Domain, key, value, out matchedDomain);
        break;
      }

      case Brimeto.Technology.Rkit.ValueType.Tuple: {
        int nDomainAtt = ((Domain[]) domain.IntParam).Length;

        result = true;
        // Every branch assigns matchedDomain, as C# requires for an out parameter; Tuple and a
        // Multiform matched by name report the compound domain itself.
        matchedDomain = null;

        // Example: domains [Keyword {a,b}, Name] with value ["a","x"] match at both positions, so
        // result stays true and matchedDomain is the tuple; ["c","x"] fails at position 0 and
        // returns false.
        for (int j = 0; j < nDomainAtt; j++) {
          Domain[]   domainArray = domain.IntParam as Domain[];

          if (value is ICollection<object> coll) {
            if (j < coll.Count && MatchDomain(domainArray[j], key, coll.ToArray()[j], out _)) {
               matchedDomain = domain;
            } else {
              result = false;
            }
          }
        }
        break;
      }

      case Brimeto.Technology.Rkit.ValueType.Multiform: {

        // A value equal to the domain's own name matches without trying the alternatives.
        if (value.Equals(domain.Name)) {
          result = true;
          matchedDomain = domain;
          break;
        }
        else {
          result = false;
          matchedDomain = null;

          if (domain.IntParam == null || !(domain.IntParam is Domain[]))
            break;

          Domain[] domainArray = domain.IntParam as Domain[];

          // Alternatives are tried in array order, and the first match stops the loop and passes
          // back its matchedDomain.
          for (int j = 0; j < domainArray.Length && result == false; j++) {
            result = MatchDomain(domainArray[j], key, value, out matchedDomain) == true;
          }
        }

        break;
      }

      case Brimeto.Technology.Rkit.ValueType.Int: {
        // Integers match only on CAD_MODEL objects whose color attribute, compared ignoring case,
        // holds exactly the constant below; all other integers leave result false.
        switch (Type) {
        case "CAD_MODEL": {
          // Special case, because in rkm files also "not_defined" enumeration is added as value
          if (key.Equals("color", StringComparison.OrdinalIgnoreCase)) {
            if (value.Equals(0xffffff)) {
              result = true;
            }
          }
          break;
        }
        }
        matchedDomain = null;
        break;
      }

      case Brimeto.Technology.Rkit.ValueType.Keyword: {
        string[] values = (domain.IntParam as string[]);

        matchedDomain = null;

        for (int j = 0; j < values.Length; j++) {
          // Keywords are compared by their string forms with ordinal, case-sensitive equality.
          if (values[j].ToString() == value.ToString()) {
            result = true;
            break;
          }
        }
        break;
      }

      // Double, String, Pointer, Reference, Function, Pfunction and unrecognized domains never
      // match.
      case Brimeto.Technology.Rkit.ValueType.Double: {
        matchedDomain = null;
        break;
      }

      case Brimeto.Technology.Rkit.ValueType.String: {
        matchedDomain = null;
        break;
      }

      case Brimeto.Technology.Rkit.ValueType.Pointer: {
        matchedDomain = null;
        break;
      }

      case Brimeto.Technology.Rkit.ValueType.Name: {
        matchedDomain = null;
        // Name domains accept any value.
        result = true;
        break;
      }

      case Brimeto.Technology.Rkit.ValueType.Reference: {
        matchedDomain = null;
        break;
      }

      case Brimeto.Technology.Rkit.ValueType.Function: {
        matchedDomain = null;
        break;
      }

      case Brimeto.Technology.Rkit.ValueType.Pfunction: {
        matchedDomain = null;
        break;
      }

      default: {
        matchedDomain = null;
        break;
      }
      }

      return result;
    }
  }
}
