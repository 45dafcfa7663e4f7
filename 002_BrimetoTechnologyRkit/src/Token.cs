/*
 * Holds one token's text together with its source file, line and parsing culture. It gives a
 * parser the checks it needs: a file:line position for error messages, name validation and literal
 * matching. It also converts the text into a string, int, double or bare word.
 */
namespace Brimeto.Technology.Rkit {
  using System;
  using System.Globalization;

  internal class Token {
    internal CultureInfo CultureInfo { get; set; }

    internal string FileName { get; set; }

    internal int Line { get; set; }

    internal string Value { get; set; }

    internal Token(string filename, int line, string value, CultureInfo cultureinfo)
    {
      FileName = filename;
      Line = line;
      Value = value;
      CultureInfo = cultureinfo;
    }

    internal string Position() {
      return $"{FileName}:{Line}";
    }

    internal static bool IsName(string name) {
      for (int i = 0; i < name.Length; i++) {
        // The first character must be a letter, '_', '-' or '.'; later characters may also be
        // digits, so "a1" passes and "1a" fails. An empty string passes.
        if (name[i] != '_' && name[i] != '-' && name[i] != '.' && !Char.IsLetter(name[i])) {
          if (i == 0 || !Char.IsNumber(name[i])) {
            return false;
          }
        }
      }
      return true;
    }

    internal void ExpectName() {
      if (!IsName(Value)) {
        throw new Exception($"{Position()}: Expecting object or attribute name or type. Got '{Value}'");
      }
    }

    internal void Expect(string what) {
      if (Value != what) {
        throw new Exception($"{Position()}: Expecting '{what}' got '{Value}'");
      }
    }

    internal bool Is(string what) {
      return Value == what;
    }

    internal object ParseValue() {
      // A quoted token loses its first and last characters, so "ab" written with its quotes yields
      // ab.
      if (Value[0] == '"') {
        return Value.Substring(1, Value.Length - 2);
      }
      else if (Value[0] == '.' || Value[0] == ',' || Value[0] == '-' || Char.IsNumber(Value[0])) {
        bool plus = true;
        bool isinteger = true;

        // Only digits, after an optional leading minus, keep the token an integer: "-12" becomes
        // int -12, while "1.5" goes to double parsing.
        for (int i = 0; i < Value.Length; i++) {
          if (i == 0 && Value[i] == '-') {
            plus = false;
          }
          else if (!Char.IsNumber(Value[i])) {
            isinteger = false;
            break;
          }
        }

        if (isinteger) {
          int v = 0;
          try {
            v = int.Parse(Value, CultureInfo.NumberFormat);
          } catch (OverflowException) {
            // Values beyond the int range are clamped to the extreme of the matching sign.
            v = plus ? Int32.MaxValue : Int32.MinValue; // no limit given in R reference guide
          }
          return v;
        }
        else {
          double v = 0.0;
          try {
            // Parsing uses the token's culture, so the accepted decimal separator follows that
            // culture.
            v = Double.Parse(Value, CultureInfo.NumberFormat);
          } catch (OverflowException) {
            v = plus ? Double.MaxValue : Double.MinValue; // no limit given in R reference guide
          }
          return v;
        }
      }
      else {
        // Any other text, such as keywords and punctuation, is returned as it stands.
        return Value;
      }
    }
  }
}
