/*
 * Keeps a resource's top-level Robject list plus a per-type index by name. It loads from a binary
 * format or from text via Parser and writes back to binary or text. The binary form is an 8-byte
 * header, a space-terminated decimal string count, zero-terminated strings, 'O' object records,
 * and a final '$'; records refer to strings by table index, with index 0 reserved for the empty
 * string. Add and Delete keep Objects and _typeHash in step and set HasChanges; loading and saving
 * clear it, and each real change of the flag raises HasChangesChanged.
 */
using System;
using System.IO;
using System.Text;
using System.Globalization;
using System.Collections.Generic;

namespace Brimeto.Technology.Rkit
{
  public class Resource
  {
    #region Binary file reading
    /// <summary>
    /// Cursor state for Load(byte[]) and the Read helpers; _binBytes is set only while a binary
    /// load runs.
    /// </summary>
    private byte[] _binBytes;
    private int _binIndex;
    #endregion
    private bool _hasChanges;
    /// <summary>
    /// Per type: a name-to-object map, where a null value marks a deleted name, and an ordered list
    /// that also holds unnamed objects.
    /// </summary>
    private readonly Dictionary<string,ObjectData> _typeHash;
    private bool _loadOnlyStrings;

    #region Public
    public Encoding Encoding { get; set; }

    public IGrammar Grammar { get; private set; }

    public bool HasChanges
    {
      get => _hasChanges;
      // The event fires only when the value actually changes, so repeated edits raise it once.
      set
      {
        if (value != _hasChanges)
        {
          _hasChanges = value;
          HasChangesChanged?.Invoke(this, EventArgs.Empty);
        }
      }
    }

    public List<Robject> Objects { get; }

    public event EventHandler HasChangesChanged;
    #endregion

    #region Internal & Private
    /// <summary>
    /// String table for the binary format; index 0 is the empty string and is not written by Save.
    /// </summary>
    internal List<string> ResourceStrings { get; }

    /// <summary>
    /// Read by Parser at construction to keep one language's strings.
    /// </summary>
    internal string Language { get; set; }

    public Resource()
    {
      _typeHash = new Dictionary<string, ObjectData>();
      Objects = new List<Robject>();
      ResourceStrings = new List<string>();
      Encoding = Encoding.Default;
      HasChanges = false;
    }

    /// <summary>
    /// Must be called before LoadAsText for the language and strings-only settings to reach the
    /// parser; the grammar is initialised here.
    /// </summary>
    public void SetGrammar(IGrammar grammar, string language = null, bool loadOnlyStrings = false)
    {
      _loadOnlyStrings = loadOnlyStrings;
      Language = language;
      Grammar = grammar;
      Grammar.Init();
    }
    #endregion

    #region Load & Save
    public void Load(string fileName)
    {
      FileStream fileStream = File.OpenRead(fileName);
      BinaryReader binaryReader = new BinaryReader(fileStream);
      // The whole file is read into memory; its length is cast to int.
      byte[] bytes = binaryReader.ReadBytes((int)fileStream.Length);
      binaryReader.Close();
      fileStream.Close();
      Load(bytes);
    }

    public void Load(byte[] bytes)
    {
      bool done = true;
      _binBytes = bytes;
      // Skips the 8-byte header that Save writes as "RES 1.0\n".
      _binIndex = 8;
      // The count is decimal text ended by a space, for example "3 " before three strings.
      int numberOfStrings = Convert.ToInt32(ReadString(' '));
      ResourceStrings.Add(string.Empty);
      for (int i = 1; i <= numberOfStrings; i++)
        ResourceStrings.Add(ReadString(Convert.ToChar(0)));

      while (done)
      {
        // Top-level loop: 'O' starts an object record, '$' ends the data, and any other byte is an
        // error.
        switch (Convert.ToChar(_binBytes[_binIndex++]))
        {
          case 'O':
            Robject robject = Read(null);
            Add(robject);
            break;
          case '$':
            done = false;
            break;
          default:
            throw new Exception("Syntax error in binary file");
        }
      }
      // Drops the buffer and cursor state once all records are read.
      _binBytes = null;
      GC.Collect();
      // Add sets HasChanges for each loaded object, so it is cleared at the end.
      HasChanges = false;
    }

    public void LoadAsText(string fileName, string[] includeDirs = null, CultureInfo ci = null)
    {
      // The file is opened with read, write and delete sharing, so other processes can keep using
      // it; text is decoded with this resource's Encoding.
      using (StreamReader reader = new StreamReader(new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Delete | FileShare.Read | FileShare.Write), Encoding))
        using (Parser p = new Parser(this, fileName, reader, includeDirs, _loadOnlyStrings))
        {
          p.Encoding = Encoding;
          if (ci != null)
            p.UserCulture = ci;
          p.Parse();
        }
      HasChanges = false;
    }

    /// <summary>
    /// Always returns true. The header, count and final '$' use Encoding.Default, while the table
    /// strings use this resource's Encoding, each followed by a zero byte.
    /// </summary>
    public bool Save(out byte[] bytes)
    {
      List<byte> bList = new List<byte>();

      // write header
      bList.AddRange(System.Text.Encoding.Default.GetBytes("RES 1.0\n"));
      // Count minus one, because the reserved empty string at index 0 is not written.
      bList.AddRange(System.Text.Encoding.Default.GetBytes(string.Format("{0} ", ResourceStrings.Count - 1)));
      // write strings
      for (int i = 1; i < ResourceStrings.Count; i++)
      {
        string resstr = ResourceStrings[i];
        bList.AddRange(Encoding.GetBytes(resstr));
        bList.Add(0);
      }

      // write objects
      foreach(Robject robject in Objects)
        robject.ToBytes(bList);

      // write done
      bList.AddRange(System.Text.Encoding.Default.GetBytes("$"));
      
      bytes = bList.ToArray();
      HasChanges = false;
      return true;
    }

    /// <summary>
    /// File.Create replaces any existing file with the saved bytes.
    /// </summary>
    public bool Save(string fileName)
    {
      byte[] bytes;
      if (Save(out bytes))
      {
        FileStream fileStream = File.Create(fileName);
        BinaryWriter binaryWriter = new BinaryWriter(fileStream);
        binaryWriter.Write(bytes);
        binaryWriter.Close();
        fileStream.Close();
        return true;
      }
      return false;
    }

    /// <summary>
    /// The encoding argument overrides the Encoding property only for this call.
    /// </summary>
    public void SaveAsText(string fileName, Encoding encoding = null)
    {
      using (TextWriter sw = new StreamWriter(fileName, false, encoding ?? Encoding))
      {
        StringBuilder sb = new StringBuilder();
        foreach (Robject robject in Objects)
          robject.ToString(sb);
        sw.Write(sb.ToString());
        HasChanges = false;
      }
    }
    #endregion

    #region Modify
    public Robject Add(string type, string name)
    {
      return Add(new Robject(this, type, name));
    }

    /// <summary>
    /// Named objects must be unique within their type, but a name emptied by Delete can be reused.
    /// Null names are never indexed; an empty name is indexed like any other, so a second
    /// empty-named object of one type is rejected.
    /// </summary>
    public Robject Add(Robject robject)
    {
      ObjectData typeData;

      if (_typeHash.TryGetValue(robject.Type, out ObjectData existing))
        typeData = existing;
      else
      {
        typeData = new ObjectData
        {
          ObjectHash = new Dictionary<string,Robject>(),
          ObjectList = new List<Robject>()
        };
        _typeHash[robject.Type] = typeData;
      }
      if (robject.Name != null)
      {
        if (typeData.ObjectHash.ContainsKey(robject.Name) && typeData.ObjectHash[robject.Name] != null)
          throw new Exception("AddObject: Object '" + robject.Name + "' of type '" + robject.Type + "' already exists");
        typeData.ObjectHash[robject.Name] = robject;
      }
      typeData.ObjectList.Add(robject);
      Objects.Add(robject);
      HasChanges = true;
      return robject;
    }

    /// <summary>
    /// Objects with a null or empty name are removed by reference only. A named object's map entry
    /// is set to null rather than removed, which lets Add reuse the name.
    /// </summary>
    public void Delete(Robject robject)
    {
      if (!_typeHash.TryGetValue(robject.Type, out ObjectData data))
        throw new ArgumentException("Delete: Type '" + robject.Type + "' does not exist", "type");
      if (string.IsNullOrEmpty(robject.Name))
      {
        data.ObjectList.Remove(robject);
        Objects.Remove(robject);
        HasChanges = true;
        return;
      }
      if (!data.ObjectHash.ContainsKey(robject.Name))
        throw new ArgumentException("Delete: Object '" + robject.Name + "' of type '" + robject.Type + "' does not exist", "name");
      // The key stays with a null value, so a later Find for this name returns null instead of
      // throwing.
      data.ObjectHash[robject.Name] = null;
      data.ObjectList.Remove(robject);
      Objects.Remove(robject);
      HasChanges = true;
    }

    /// <summary>
    /// Deleting an already deleted name finds its null entry, removes nothing from the lists, and
    /// still sets HasChanges.
    /// </summary>
    public void Delete(string type, string name)
    {
      if (!_typeHash.TryGetValue(type, out ObjectData data))
        throw new ArgumentException("Delete: Type '" + type + "' does not exist", "type");
      if (!data.ObjectHash.TryGetValue(name, out Robject robject))
        throw new ArgumentException("Delete: Object '" + name + "' of type '" + type + "' does not exist", "name");
      data.ObjectHash[name] = null;
      data.ObjectList.Remove(robject);
      Objects.Remove(robject);
      HasChanges = true;
    }
    #endregion

    #region Query
    /// <summary>
    /// Throws ArgumentException for an unknown type or a name never added, and returns null for a
    /// deleted name.
    /// </summary>
    public Robject Find(string type, string name)
    {
      if (!_typeHash.TryGetValue(type, out ObjectData data))
        throw new ArgumentException("Find: Type '" + type + "' does not exist", "type");
      if (!data.ObjectHash.TryGetValue(name, out Robject robject))
        throw new ArgumentException("Find: Object '" + name + "' of type '" + type + "' does not exist", "name");
      return robject;
    }
    #endregion

    #region Helper methods

    /// <summary>
    /// An object record is a type index and a name index, each space-terminated decimal, then items
    /// until 'o': 'a' and 'A' attributes and nested 'O' children. Name index 0 gives an empty name.
    /// Children are attached to o; top-level objects are returned to Load, which adds them.
    /// </summary>
    private Robject Read(Robject parent)
    {
      Robject o;
      bool done = true;
      string objectTypestr = ResourceStrings[Convert.ToInt32(ReadString(' '))];
      string nameStrt = ResourceStrings[Convert.ToInt32(ReadString(' '))];
      if (parent == null)
        o = new Robject(this, objectTypestr, nameStrt);
      else
        o = new Robject(parent, objectTypestr, nameStrt);

      while (done)
      {
        switch (Convert.ToChar(_binBytes[_binIndex++]))
        {
          case 'a':
            ReadAttribute(o);
            break;
          case 'A':
            ReadAttributeNr(o);
            break;
          case 'O':
            o.AddChild(Read(o), true);
            break;
          case 'o':
            done = false;
            break;
          default:
            throw new Exception("Syntax error in binary file");
        }
      }
      return o;
    }

    /// <summary>
    /// An 'a' record holds exactly one value.
    /// </summary>
    private void ReadAttribute(Robject robject)
    {
      String attributestr;
      int nr;
      attributestr = ResourceStrings[Convert.ToInt32(ReadString(' '))];
      nr = 1;
      ReadValues(robject, attributestr, nr);
    }

    /// <summary>
    /// An 'A' record carries an explicit value count before the values.
    /// </summary>
    private void ReadAttributeNr(Robject robject)
    {
      String attributestr;
      int nr;
      attributestr = ResourceStrings[Convert.ToInt32(ReadString(' '))];
      nr = Convert.ToInt32(ReadString(' '));
      ReadValues(robject, attributestr, nr);
    }

    /// <summary>
    /// One type byte precedes all nr values. Because nr is decremented before use, a count of 3
    /// fills index 2, then 1, then 0.
    /// </summary>
    private void ReadValues(Robject robject, String attributestr, int nr)
    {
      byte id = _binBytes[_binIndex++];

      while (nr > 0)
      {
        nr--;

        switch (Convert.ToChar(id))
        {
          case 'I': // int
            int intvalue = Convert.ToInt32(ReadString(' '));
            robject.SetAttribute(attributestr, intvalue, nr);
            break;
          case 'K': // keyword
            string keywordvalue = ResourceStrings[Convert.ToInt32(ReadString(' '))];
            robject.SetAttribute(attributestr, keywordvalue, nr);
            break;
          case 'D': // double
            string s1 = ReadString(' ');
            // Doubles are written as text and parsed with the invariant culture, so the binary
            // form does not depend on the user's locale.
            double doublevalue = Double.Parse(s1, CultureInfo.InvariantCulture);
            robject.SetAttribute(attributestr, doublevalue, nr);
            break;
          case 'R': // reference
            // Every kind except int and double is a string-table index.
            string referencevalue = ResourceStrings[Convert.ToInt32(ReadString(' '))];
            robject.SetAttribute(attributestr, referencevalue, nr);
            break;
          case 'S': // string
            string stringvalue = ResourceStrings[Convert.ToInt32(ReadString(' '))];
            robject.SetAttribute(attributestr, stringvalue, nr);
            break;
          case 'N': // name
            string namevalue = ResourceStrings[Convert.ToInt32(ReadString(' '))];
            robject.SetAttribute(attributestr, namevalue, nr);
            break;
          case 'F': // function
            string functionvalue = ResourceStrings[Convert.ToInt32(ReadString(' '))];
            robject.SetAttribute(attributestr, functionvalue, nr);
            break;
          case 'P': // pfunction
            string pfunctionvalue = ResourceStrings[Convert.ToInt32(ReadString(' '))];
            robject.SetAttribute(attributestr, pfunctionvalue, nr);
            break;
          default:
            throw new Exception("Syntax error in binary file");
        }
      }
    }

    /// <summary>
    /// Scans to the terminator and leaves the cursor just past it. It decodes the bytes before it
    /// with Encoding, so bytes "12 " give "12"; a missing terminator runs past the array end and
    /// throws.
    /// </summary>
    private string ReadString(char endchar)
    {
      byte end = Convert.ToByte(endchar);
      int startIndex = _binIndex;

      while (_binBytes[_binIndex++] != end) ;
      return Encoding.GetString(_binBytes, startIndex, _binIndex - startIndex - 1);
    }
    #endregion
  }
}
