/*
 * Turns a text resource description into Robject trees inside the owning Resource. GetToken splits
 * the character stream into quoted strings, single separator characters and bare words, skipping
 * whitespace and both comment styles. Parse is recursive: each "{" creates an object through
 * Create and parses its body until "};", and "name = value;" sets an attribute on the current
 * object, checked against the grammar's domains when one is set. An include statement swaps the
 * reader, file name and line counter, parses the included file into the same current object, and
 * then restores them. Blocks the grammar or the strings-only and one-language settings reject are
 * skipped with IgnoreCurrent.
 */
using System;
using System.IO;
using System.Text;
using System.Globalization;
using System.Collections;

namespace Brimeto.Technology.Rkit
{
  internal class Parser : IDisposable
  {
    /// <summary>
    /// Used in every error message, and replaced by the included file's path while an include is
    /// parsed.
    /// </summary>
    private string _filename;
    private readonly string[] _includedirs;
    private readonly bool _onlyStrings;
    /// <summary>
    /// 1-based line counter advanced by ReadChar on each '\n'; it is saved and restored around
    /// includes.
    /// </summary>
    private int _line;
    private StreamReader _reader;
    private readonly Resource _resource;
    /// <summary>
    /// EscapeChars and QuoteChars are parallel: a character after a backslash found at index i in
    /// QuoteChars becomes EscapeChars[i], so "\n" in the source becomes a newline.
    /// </summary>
    private const string EscapeChars = "\n\r\t\\\"";
    private const string QuoteChars = "nrt\\\"";
    /// <summary>
    /// Each of these characters is a token by itself and also ends a bare word, so "a=b;" splits
    /// into four tokens.
    /// </summary>
    private const string SeparatorChars = "{}()=;\",";
    /// <summary>
    /// True when the resource has a non-blank Language; Parse then stores only string attributes of
    /// that language.
    /// </summary>
    private readonly bool _onlyOneLanguage;

    internal Encoding Encoding { get; set; }
    internal CultureInfo UserCulture { get; set; }

    internal Parser(Resource resource, string filename, StreamReader reader, string[] includeDirs, bool onlyStrings)
    {
      _resource = resource;
      _reader = reader;
      _filename = filename;
      _line = 1;
      _includedirs = includeDirs;
      _onlyStrings = onlyStrings;
      // Used for included files; LoadAsText overwrites it with the resource's Encoding.
      Encoding = Encoding.Default;
      UserCulture = CultureInfo.CurrentCulture;
      _onlyOneLanguage = !string.IsNullOrWhiteSpace(resource.Language);
    }

    /// <summary>
    /// Every character read must go through here so that _line stays accurate; returns -1 at end of
    /// stream.
    /// </summary>
    private int ReadChar()
    {
      int c = _reader.Read();

      if (c == '\n')
        _line++;
      return c;
    }

    private int PeekChar()
    {
      int c = _reader.Peek();
      while (char.IsWhiteSpace((char)c))
      {
        ReadChar();
        c = _reader.Peek();
      }
      return c;
    }

    /// <summary>
    /// Reused by every GetToken call and cleared at its start, so token text is copied out with
    /// ToString before the next call.
    /// </summary>
    private StringBuilder _sb = new StringBuilder();

    /// <summary>
    /// Returns null at end of input only when allowend is true; otherwise end of input throws with
    /// file and line.
    /// </summary>
    private Token GetToken(bool allowend)
    {
      int c;
      while (true)
      {
        c = ReadChar();
        if (c == -1)
        {
          if (!allowend)
            throw new Exception(string.Format("{0}:{1}: unexpected end of file", _filename, _line));
          else
            return null;
        }
        if (char.IsWhiteSpace((char)c))
          continue;
        if (c != '/')
          break;

        // A '/' starts a comment only when followed by '*' or '/'; any other '/' begins a
        // bare-word token.
        int c2 = _reader.Peek();
        if (c2 == '*')
        {
          ReadChar();
          // An unclosed block comment is reported as an unexpected end of file.
          while (c != '*' || _reader.Peek() != '/')
          {
            c = ReadChar();
            if (c == -1)
              throw new Exception(string.Format("{0}:{1}: unexpected end of file", _filename, _line));
          }
          // Consumes the closing '/' that the loop condition only peeked.
          ReadChar();
        }
        else if (c2 == '/')
        {
          // Reads through the newline. At end of file it breaks, and the outer loop's next
          // ReadChar returns -1 and handles the end.
          while ((c = ReadChar()) != '\n')
          {
            if (c == -1)
              break;
          }
        }
        else
          break;
      }

      // Taken after the skipping, so the token reports the line its first character is on.
      int line = _line;
      
      _sb.Clear();
      // The token text keeps both quotes and has escapes decoded. An unknown escape keeps its
      // backslash, so "\q" stays as two characters, and newlines inside quotes are accepted.
      if (c == '"')
      {
	_sb.Append((char)c);
	bool escape = false;
	while (true)
	{
	  c = ReadChar();
	  if (c == -1)
	    throw new Exception(string.Format("{0}:{1}: unexpected end of string", _filename, _line));
	  if (escape)
	  {
	    int i = QuoteChars.IndexOf((char)c);
	    if (i >= 0)
	      _sb.Append(EscapeChars[i]);
	    else
	    {
	      _sb.Append('\\');
	      _sb.Append((char)c);
	    }
	    escape = false;
	    continue;
	  }
	  else if (c == '\\')
	  {
	    escape = true;
	    continue;
	  }
	  else if (c == '"')
	  {
	    _sb.Append((char)c);
	    break;
	  }
	  _sb.Append((char)c);
	}
      }
      else
      {
	_sb.Append((char)c);
	// A separator is a one-character token. Any other start grows with Peek until a separator,
	// whitespace or end, so the terminator stays in the stream for the next call.
	if (SeparatorChars.IndexOf((char)c) < 0)
	{
	  do
	  {
	    c = _reader.Peek();
	    if (c == -1 || SeparatorChars.IndexOf((char)c) >= 0 || char.IsWhiteSpace((char)c))
	      break;
	    _sb.Append((char)c);
	    ReadChar();
	  }
	  while (true);
	}
      }
      return new Token(_filename, line, _sb.ToString(), UserCulture);
    }

    /// <summary>
    /// Reads a token where end of input is an error and passes it to Token.Expect with the required
    /// text.
    /// </summary>
    private Token GetToken(string what)
    {
      Token token = GetToken(false);
      token.Expect(what);
      return token;
    }

    /// <summary>
    /// Returns null when a grammar is set and does not list the type, so the caller skips the
    /// block. Top-level objects go to Resource.Add, nested ones to AddChild, and failures are
    /// rethrown with the type token's position.
    /// </summary>
    private Robject Create(Robject robject, Token type, Token name)
    {
      string typestr = type.Value;
      string namestr = name != null ? name.Value : null;

      if (_resource.Grammar != null && !_resource.Grammar.Objects.ContainsKey(typestr))
        return null;

      Robject id = null;

      try
      {
        if (robject == null)
          id = _resource.Add(typestr, namestr);
        else
          id = robject.AddChild(typestr, namestr, true);
      }
      catch (Exception e)
      {
        throw new Exception(string.Format("{0}: Cannot create object '{1}': {2}", type.Position(), typestr, e.Message));
      }
      return id;
    }

    /// <summary>
    /// Called after "=". A "(" starts a list; any other first token is the whole value.
    /// </summary>
    private object ReadAttributeValue()
    {
      Token value;

      value = GetToken(false);
      if (!value.Is("("))
      {
	// Tokens after the first, up to the ';', are read and dropped; PeekChar leaves the ';' itself
	// for Parse to consume.
	while (PeekChar() != ';')
	  GetToken(false);
	return value.ParseValue();
      }
      else
      {
	// "(1, 2)" gives a two-element ArrayList of parsed values and "()" an empty one; items must be
	// separated by ",".
	ArrayList list = new ArrayList();
	value = GetToken(false);
	if (!value.Is(")"))
	{
	  while (true)
	  {
	    list.Add(value.ParseValue());
	    value = GetToken(false);
	    if (value.Is(")"))
	      break;
	    value.Expect(",");
	    value = GetToken(false);
	  }
	}
	return list;
      }
    }

    /// <summary>
    /// A repeatable attribute is given its current count as the index, so each new assignment
    /// targets the next slot; a negative count becomes 0. Other attributes always use index 0.
    /// </summary>
    private void SetSimpleAttribute(Robject robject, Token name, string attributeType, object value)
    {
      int type = 0;

      if (robject.IsRepeatable(attributeType))
      {
        type = robject.GetAttributeCount(attributeType);
        if (type < 0)
          type = 0;
      }

      try
      {
        robject.SetAttribute(attributeType, value, type);
      }
      catch (Exception e)
      {
        throw new Exception(string.Format("{0}: {1}", name.Position(), e.Message));
      }
    }

    /// <summary>
    /// Returns null on no match. For a scalar match it returns the matching Domain, and for List
    /// and Tuple an ArrayList of per-element results parallel to the value list. SetAttributes
    /// walks this shape alongside the value.
    /// </summary>
    private object MatchDomain(Domain domain, object attributeValue)
    {
      ArrayList list = attributeValue as ArrayList;
      switch (domain.Type)
      {
        case ValueType.Int:
          if (attributeValue is int)
            return domain;
          break;
        case ValueType.Double:
          // Ints are accepted for Double domains; SetAttributes converts them later.
          if (attributeValue is double || attributeValue is int)
            return domain;
          break;
        case ValueType.String:
          if (attributeValue is string)
            return domain;
          break;
        case ValueType.Name:
        case ValueType.Keyword:
          if (attributeValue is string && Token.IsName((string)attributeValue))
            return domain;
          break;
        case ValueType.List:
          {
            // A non-list value matched against a List domain is treated as a single element and
            // returns a Domain, not a list.
            Domain subdomain = (Domain)domain.IntParam;
            if (list != null)
            {
              ArrayList newlist = new ArrayList();
              foreach (object value in list)
              {
                object newvalue = MatchDomain(subdomain, value);
                if (newvalue == null)
                  return null;
                newlist.Add(newvalue);
              }
              return newlist;
            }
            else
              return MatchDomain(subdomain, attributeValue);
          }
        case ValueType.Multiform:
          {
            Domain[] domains = (Domain[])domain.IntParam;

            // Alternatives are tried in array order and the first match wins. Like the Tuple case,
            // the loop stops before the array's last entry.
            for (int i = 0; i < domains.Length - 1; i++)
            {
              object newvalue = MatchDomain(domains[i], attributeValue);
              if (newvalue != null)
                return newvalue;
            }
          }
          break;
        case ValueType.Tuple:
          if (list != null)
          {
            ArrayList newlist = new ArrayList();
            Domain[] domains = (Domain[])domain.IntParam;
            // A Tuple domain array of 3 entries matches only lists of exactly 2 values, each
            // checked against its own position.
            if (domains.Length - 1 != list.Count)
              return null;
            for (int i = 0; i < domains.Length - 1; i++)
            {
              object newvalue = MatchDomain(domains[i], list[i]);
              if (newvalue == null)
                return null;
              newlist.Add(newvalue);
            }
            return newlist;
          }
          break;
        case ValueType.Pointer:
        case ValueType.Function:
        case ValueType.Pfunction:
          if (attributeValue is string)
            return domain;
          break;
      }
      return null;
    }

    /// <summary>
    /// Grammar attribute keys are looked up in upper case, so "width" in the text is found as
    /// "WIDTH".
    /// </summary>
    private string GetAttributeType(string typename)
    {
      return typename.ToUpperInvariant();
    }

    /// <summary>
    /// An attribute name missing from the object's Attributes dictionary throws
    /// KeyNotFoundException from the indexer. A grammar entry that is not an ObjectList gives null.
    /// </summary>
    private AttributeList FindAttribute(string objecttype, string attributetype)
    {
      ObjectList ol = _resource.Grammar.Objects[objecttype] as ObjectList;
      if (ol != null)
        return ol.Attributes[attributetype];
      else
        return null;
    }

    /// <summary>
    /// Pairs the MatchDomain result with the value index by index, recursing into nested lists.
    /// Each leaf is stored under its Domain's AttributeType when that is set, otherwise under the
    /// written attribute name, so one tuple value can fill several attributes.
    /// </summary>
    private void SetAttributes(Robject robject, Token name, string attributeType, object domain, object attributeValue)
    {
      if (domain is ArrayList)
      {
        ArrayList domainlist = (ArrayList)domain;
        ArrayList valuelist = (ArrayList)attributeValue;
        if (domainlist.Count != valuelist.Count)
          throw new Exception("messup");
        for (int i = 0; i < domainlist.Count; i++)
          SetAttributes(robject, name, attributeType, domainlist[i], valuelist[i]);
      }
      else
      {
        Domain simpledomain = (Domain)domain;
        // Ints that matched a Double domain are stored as doubles.
        if (simpledomain.Type == ValueType.Double && attributeValue is int)
          attributeValue = Convert.ToDouble(attributeValue);

        if (simpledomain.AttributeType != null)
          SetSimpleAttribute(robject, name, simpledomain.AttributeType, attributeValue);
        else
          SetSimpleAttribute(robject, name, attributeType, attributeValue);
      }
    }

    /// <summary>
    /// Without a grammar the raw value is stored under the name exactly as written. With a grammar
    /// the name is upper-cased, its domain is found from the current object's type, and a
    /// non-matching value is an error.
    /// </summary>
    private void SetAttribute(Robject robject, Token name, object attributeValue)
    {
      string attributeType = name.Value;

      if (_resource.Grammar == null)
      {
        SetSimpleAttribute(robject, name, attributeType, attributeValue);
        return;
      }

      attributeType = GetAttributeType(attributeType);

      AttributeList attr = FindAttribute(robject.Type, attributeType);
      object newvalue = MatchDomain(attr.Domain, attributeValue);

      if (newvalue == null)
      {
        throw new Exception(string.Format("{0}: attribute '{1}' value does not match it's domain", name.Position(), name.Value));
      }
      SetAttributes(robject, name, attributeType, newvalue, attributeValue);
    }

    /// <summary>
    /// Resolves the token's parsed value as a path. It first tries the path as given, relative to
    /// the process working directory, then each include directory in order, and the first existing
    /// file wins.
    /// </summary>
    private string FindIncludeFile(Token include)
    {
      string name = (string)include.ParseValue();

      if (File.Exists(name))
        return name;
      if (_includedirs != null)
      {
        foreach (string dir in _includedirs)
        {
          string path = Path.Combine(dir, name);

          if (File.Exists(path))
            return path;
        }
      }
      throw new Exception(string.Format("{0}: cannot locate include file: {1}", include.Position(), include.Value));
    }

    /// <summary>
    /// Called after a block's "{" has been consumed. It skips tokens through the matching "}" and
    /// its ";", recursing for nested blocks, and returns quietly at end of input.
    /// </summary>
    private void IgnoreCurrent()
    {
      Token token;

      while ((token = GetToken(true)) != null)
      {
        if (token.Is("}"))
        {
          GetToken(";");
          return;
        }
        else if (token.Is("{"))
          IgnoreCurrent();
      }
    }

    /// <summary>
    /// With current null this is top level, where end of input ends parsing normally. Inside a
    /// block it returns after "};", and end of input there throws.
    /// </summary>
    internal void Parse(Robject current = null)
    {
      Token t;

      while ((t = GetToken(current == null)) != null)
      {
        if (t.Is("include"))
        {
          Token name = GetToken(false);

          // Reader, file name and line are saved so errors inside the include name the included
          // file, and parsing resumes exactly where it stopped.
          StreamReader saveReader = _reader;
          string saveFilename = _filename;
          int saveLine = _line;
          _filename = FindIncludeFile(name);
          _line = 1;
          Stream s = File.OpenRead(_filename);
          // Included files are decoded with this parser's Encoding, not from the outer reader's
          // encoding.
          _reader = new StreamReader(s, Encoding);
          Parse(current);
          _reader.Close();
          _reader = saveReader;
          _filename = saveFilename;
          _line = saveLine;
          // The include statement must end with ';' after the included file is done.
          GetToken(";");
        }
        else if (t.Is("}"))
        {
          if (current == null)
            throw new Exception(string.Format("{0}: unexpected '{1}'", t.Position(), t.Value));
          GetToken(";");
          current = null;
          break;
        }
        else
        {
          t.ExpectName();
          // create and name object
          // set attribute
          Token token = GetToken(false);
          // Three forms follow a name: "type { ... };" for an unnamed object, "attr = value;" for
          // an attribute, and "type name { ... };" for a named object.
          if (token.Is("{"))
          {
            // open object
            Robject id = Create(current, t, null);

            if (id == null)
              IgnoreCurrent();
            else
              Parse(id);
          }
          else if (token.Is("="))
          {
            // set attribute
            object value = ReadAttributeValue();

            ArrayList aval = value as ArrayList;
            if (_onlyOneLanguage)
            {
              // With Language "en", a value ("de", "Hallo") in a string object is not stored.
              // ("en", "Hello") is stored, the rest of that block is skipped through "}" and ";",
              // and parsing of the object ends.
              if (current.Type.StartsWith("string") && aval != null && aval[0].Equals(_resource.Language))
              {
                SetAttribute(current, t, value);
                // Starts from the attribute-name token and discards tokens, including the value's
                // ';', until the closing "}".
                for (; !t.Is("}"); t = GetToken(false))
                { }
                GetToken(";");
                current = null;
                break;
              }
            }
            else
              SetAttribute(current, t, value);
            GetToken(";");
          }
          else
          {
            token.ExpectName();
            GetToken("{");
            // The strings-only filter applies only to the named form; "type {" blocks are not
            // filtered here.
            if (_onlyStrings && !t.Value.StartsWith("string"))
              IgnoreCurrent();
            else
            {
              // create and name object
              Robject id = Create(current, t, token);
              if (id == null)
                IgnoreCurrent();
              else
                Parse(id);
            }
          }
        }
      }
    }

    public void Dispose()
    {
      // After includes this is the restored outer reader, so the caller's reader is the one
      // disposed.
      _reader?.Dispose();
    }
  }
}
