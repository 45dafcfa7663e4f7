namespace Brimeto.Technology.Rkit {
  using System;
  using System.Collections.Generic;

  public partial class Robject {
    /// <summary>
    /// Checks whether this object has got the specified attribute. The Type must
    /// be available in the grammar. This method is made for scripters only.
    /// </summary>
    /// <param name="type">Attribute type</param>
    /// <returns>True when the attribute is available in the grammar</returns>
    public bool HasAttribute(string type) {
      // The attribute counts as present when no grammar is loaded or the object type is not in the
      // grammar, so every name is accepted without a grammar.
      return Resource.Grammar == null ||
             !Resource.Grammar.Objects.ContainsKey(Type) ||
             Objects.Attributes.ContainsKey(type);
    }

    /// <summary>
    /// Checks whether this object has got a default value for the specified
    /// attribute. This method is made for scripters only.
    /// </summary>
    /// <param name="type">Attribute type</param>
    /// <returns>True when a default value available for the attribute</returns>
    public bool HasDefault(string type) {
      bool result = false;
      int flags = GetFlags(type);

      // Bit 16 of the grammar flags marks that a default value exists.
      if ((flags & Aflag.Hasdefault) != 0) {
        result = true;
      }
      return result;
    }

    /// <summary>
    /// Checks whether the specified attribute is defined. This method is
    /// made for scripters only.
    /// </summary>
    /// <param name="type">Attribute type</param>
    /// <returns>True when the attribute is defined ie. an explisit value
    /// is set for it</returns>
    public bool IsDefined(string type) {
      // A key mapped to a null list counts as not defined.
      return Attributes != null &&
             Attributes.ContainsKey(type) &&
             Attributes[type] != null;
    }

    /// <summary>
    /// Checks whether the specified attribute is repeatable. This method is
    /// made for scripters only.
    /// </summary>
    /// <param name="type">Attribute type</param>
    /// <returns>True when the attribute is repeatable, i.e. it can maintain a
    /// list of values in RFL</returns>
    public bool IsRepeatable(string type) {
      // Without a grammar every attribute is treated as repeatable. Bit 2 of the flags marks
      // repeatable attributes.
      return Resource.Grammar == null ||
             (GetFlags(type) & Aflag.Repeatable) != 0;
    }

    /// <summary>
    /// Checks if the specified attribute is defined as runtime. Runtime values
    /// are not saved with format.
    /// </summary>
    /// <param name="type">Attribute type</param>
    /// <returns>True if attribute is defined as runtime</returns>
    public bool IsRuntime(string type) {
      // Bit 8 marks runtime attributes. These are skipped by both the text and the byte writers.
      return (GetFlags(type) & Aflag.Runtime) != 0;
    }

    /// <summary>
    /// Checks if the specified attribute is obligatory. If attribute isn't
    /// available in grammar specification, then false is returned.
    /// </summary>
    /// <param name="type">Attribute type</param>
    /// <returns>True if attribute is obligatory</returns>
    public bool IsObligatory(string type) {
      // Bit 1 marks obligatory attributes. Reset keeps these and resets them to their defaults.
      return (GetFlags(type) & Aflag.Obligatory) != 0;
    }

    /// <summary>
    /// Returns the flags of the attribute. The flags give information about
    /// the nature of the attribute, e.g. whether it is a default attribute,
    /// obligatory mandatory.
    /// </summary>
    /// <param name="type">Attribute type</param>
    /// <returns>The flags assiciated with this attribute</returns>
    public int GetFlags(string type) {
      int flags = 0;

      // Without a grammar this returns 0, so every flag test is false. With a grammar, the indexer
      // throws when the attribute is not listed for this type.
      if (Resource.Grammar != null) {
        flags = (Objects.Attributes[type]).Flags;
      }
      return flags;
    }

    /// <summary>
    /// Gets the possible keyword values for the specified attribute in this
    /// object.
    /// </summary>
    /// <param name="type">Attribute type</param>
    /// <returns>A list of string values</returns>
    /// <exception cref="Exception">Exception is thrown if attribute type is illegal
    /// </exception>
    public string[] GetDomainValues(string type) {
      if (!HasAttribute(type)) {
        throw new Exception("GetAttribute: illegal attribute '" + type +
                           "' of object '" + Type + "'");
      }

      AttributeList attList = Objects.Attributes[type];

      if (attList.Domain.Type == ValueType.Keyword) {
        // For keyword domains, IntParam holds the allowed words as a string array.
        return attList.Domain.IntParam as string[];
      }

      return null;
    }

    /// <summary>
    /// Gets the value of the specified attribute. When the attribute is
    /// not defined (ie. the attribute hasn't got explicit value) its
    /// default value is returned if it has one. When the attribute isn't
    /// defined and it hasn't got default value then this method returns
    /// null.
    /// </summary>
    /// <param name="type">Attribute type</param>
    /// <param name="nr">Ordinal number of the attribute. This must be
    /// zero when attribute isn't repeatable</param>
    /// <returns>Value of the specified attribute</returns>
    public object GetAttribute(string type, int nr=0) {
      object result = null;
      List<object>  valueList;

      if (!HasAttribute(type)) {
        throw new Exception("GetAttribute: illegal attribute '" + type +
                           "' of object '" + Type + "'");
      }
      else if (nr > 0 && !IsRepeatable(type)) {
        throw new Exception("GetAttribute: attribute '" + type + "' of " +
                           "object '" + Type + "' is not repeatable");
      }

      if (Attributes != null && Attributes.TryGetValue(type, out valueList) &&
          valueList != null) {
        // The indexer throws when nr is past the end of the stored list. A null slot left by
        // SetAttribute falls through to the default below.
        result = valueList[nr];
      }

      // Return default value if available in grammar
      if (result == null && Resource.Grammar != null) {
        bool isDefaultAvailable;
        AttributeList attList = Objects.Attributes[type];
        isDefaultAvailable = (attList.Flags & Aflag.Hasdefault) != 0;

        switch (attList.Domain.Type) {
        case ValueType.Pointer:
        case ValueType.Name:
        case ValueType.Pfunction:
        case ValueType.List:
        case ValueType.Tuple:
        case ValueType.Multiform:
          // Not available for these
          break;
        // With no default, Int gives -1 and Double gives -1.0 rather than null. Casting callers
        // such as Equals depend on that.
        case ValueType.Int:
          // Return -1 when not available
          result = (isDefaultAvailable ? attList.DefaultInt : -1);
          break;
        case ValueType.Keyword:
          result = (isDefaultAvailable ? attList.DefaultString : null);
          break;
        case ValueType.Double:
          // The fallback is a float literal, so a missing double default comes back boxed as
          // float, not as double.
          result = (isDefaultAvailable ? attList.DefaultDouble : -1.0F);
          break;
        case ValueType.String:
          result = (isDefaultAvailable ? attList.DefaultString : String.Empty);
          break;
        case ValueType.Reference:
          result = (isDefaultAvailable ? attList.DefaultString : null);
          break;
        case ValueType.Function:
          result = (isDefaultAvailable ? attList.DefaultString : null);
          break;
        }
      }
      return result;
    }

    /// <summary>
    /// Sets the specified attribute's value. When the value is null
    /// this method actually removes the attribute when it wasn't
    /// repeatable. In case of repeatable attribute a null entry is made
    /// in the list, if not available already, and tries to set it
    /// with specified value.
    /// <p>
    /// Multiform attributes are sat with mapping them to specified
    /// subset attributes starting from zero.
    /// </p>
    /// <p>
    /// Function attributes and profile function attributes are handled
    /// same way. When the value is null in case of function attribute
    /// it removes it.
    /// </p>
    /// </summary>
    /// <param name="type">Type of the attribute to set</param>
    /// <param name="value">The value of the attribute</param>
    /// <param name="nr">Ordinal number of the attribute. This must be
    /// zero when attribute isn't repeatable</param>
    public void SetAttribute(string type, object value, int nr=0) {
      if (!HasAttribute(type)) {
        throw new Exception("SetAttribute: illegal attribute '" + type +
                           "' of object '" + Type + "'");
      }
      else if (nr > 0 && !IsRepeatable(type)) {
        throw new Exception("SetAttribute: attribute '" + type + "' of " +
                           "object '" + Type + "' is not repeatable");
      }

      // A null value removes every value of the type, not just slot nr, even for repeatable
      // attributes.
      if (value == null) {
        RemoveAttribute(type);
      }
      else {
        if (Attributes == null) {
          Attributes = new Dictionary<string, List<Object>>();
        }

        List<object>  valueList;

        if (!Attributes.ContainsKey(type)) {
          valueList = new List<object>();
          Attributes[type] = valueList;
        }
        else {
          valueList = Attributes[type];
        }

        // Pads the list with nulls up to nr. For example, setting nr 3 on an empty list yields
        // [null, null, null, value].
        while (nr > (valueList.Count - 1)) {
          valueList.Add(null);
        }
        valueList[nr] = value;
      }
      Resource.HasChanges = true;
    }


    /// <summary>
    /// Inserts the specified attribute's value. When the value is null
    /// this method actually removes the attribute when it wasn't
    /// repeatable. In case of repeatable attribute a null entry is made
    /// in the list, if not available already, and tries to set it
    /// with specified value.
    /// <p>
    /// Multiform attributes are sat with mapping them to specified
    /// subset attributes starting from zero.
    /// </p>
    /// <p>
    /// Function attributes and profile function attributes are handled
    /// same way. When the value is null in case of function attribute
    /// it removes it.
    /// </p>
    /// </summary>
    /// <param name="type">Type of the attribute to set</param>
    /// <param name="value">The value of the attribute</param>
    /// <param name="nr">Ordinal number of the attribute. This must be
    /// zero when attribute isn't repeatable</param>
    public void InsertAttribute(string type, object value, int nr) {
      if (!HasAttribute(type)) {
        throw new Exception("InsertAttribute: illegal attribute '" + type +
                           "' of object '" + Type + "'");
      }
      else if (nr > 0 && !IsRepeatable(type)) {
        throw new Exception("InsertAttribute: attribute '" + type + "' of " +
                           "object '" + Type + "' is not repeatable");
      }

      if (Attributes == null) {
        Attributes = new Dictionary<string, List<Object>>();
      }

      List<object>  valueList;

      if (!Attributes.ContainsKey(type)) {
        valueList = new List<object>();
        Attributes[type] = valueList;
      }
      else {
        valueList = Attributes[type];
      }

      // When nr is at or past the end, this delegates to SetAttribute, which pads with nulls.
      // Otherwise later values shift up by one.
      if (nr >= valueList.Count) {
        SetAttribute(type, value, nr);
      }
      else {
        valueList.Insert(nr, value);
      }
      Resource.HasChanges = true;
    }


    /// <summary>
    /// Removes all the attributes of the specified type in this object.
    /// </summary>
    /// <param name="type">Type of attribute</param>
    public void RemoveAttribute(string type) {
      if (!HasAttribute(type)) {
        throw new Exception("RemoveAttribute: illegal attribute '" + type +
                           "' of object '" + Type + "'");
      }
      else if (Attributes != null && Attributes.ContainsKey(type)) {
        Attributes.Remove(type);
      }
      Resource.HasChanges = true;
    }

    /// <summary>
    /// Removes the specified attribute from this object. When attribute is
    /// not repeatable parameter nr can be ignored, else parameter nr
    /// specifies the index in the lists of this attribute. When the list
    /// specified by parameter nr contains always the same value (i.e. String,
    /// Integer, etc.) then instead of removing the value by index (which is
    /// fast) one can remove all instances of the value. This is done so that
    /// if parameter nr is not negative then specified attribute is considered
    /// to be repeatable but it is defined with some value. All repeatable
    /// attributes in array are always defined with some value. If parameter
    /// nr is negative, then default attribite is considered. This feature is
    /// used when we move attributes between chains.
    /// </summary>
    /// <param name="type">Attribute type</param>
    /// <param name="value">Value of the attribute</param>
    /// <param name="nr">Ordinal number of the attribute. This is positive
    /// when the attribute is repeatable and its index in the attribute list</param>
    public void RemoveAttribute(string type, Object value, int nr = -1) {
      if (!HasAttribute(type)) {
        throw new Exception("RemoveAttribute: illegal attribute '" + type +
                           "' of object '" + Type + "'");
      }
      else if (nr > 0 && !IsRepeatable(type)) {
        throw new Exception("RemoveAttribute: attribute '" + type + "' of " +
                           "object '" + Type + "' is not repeatable");
      }

      if (Attributes != null && Attributes.ContainsKey(type)) {
        List<object>  valueList = Attributes[type];

        // A non-negative nr removes by position and ignores value. A negative nr removes the first
        // entry equal to value.
        if (nr >= 0) {
          if (nr < valueList.Count) {
            valueList.RemoveAt(nr);
          }
        } else {
          valueList.Remove(value);
        }

        // An emptied list is dropped, so GetAttributeCount reports -1 rather than 0.
        if (valueList.Count == 0) {
          Attributes.Remove(type);
        }
      }
      Resource.HasChanges = true;
    }

    ///<summary>
    /// Resets all attributes to their default values. Attributes that don't
    /// have default value in grammar are removed.
    /// </summary>
    public void Reset() {
      // Keys are gathered first because removing or setting attributes while enumerating the
      // dictionary would throw.
      List<string>  obligatoryList = new List<string>();
      List<string>  nonObligatoryList = new List<string>();

      // collect lists from it so that we don't modify the collection
      if (Attributes != null) {
        foreach (KeyValuePair<string, List<object>> kv in Attributes) {
          if (this.IsObligatory(kv.Key)) {
            obligatoryList.Add(kv.Key);
          }
          else {
            nonObligatoryList.Add(kv.Key);
          }
        }
      }

      foreach (String key in nonObligatoryList) {
        RemoveAttribute(key);
      }

      foreach (String key in obligatoryList) {
        ResetToDefault(key);
      }
      Resource.HasChanges = true;
    }

    /// <summary>
    /// Resets the specified attribute to its default value given in grammar.
    /// When the attribute hasn't got a default value it is removed.
    /// </summary>
    /// <param name="type">Attribute type</param>
    private void ResetToDefault(string type) {
      if (Resource.Grammar != null) {
        AttributeList attList = Objects.Attributes[type];

        // Pointer, Name, Pfunction, List, Tuple and Multiform domains have no case here, so a
        // defaulted attribute of those types is left unchanged.
        if ((attList.Flags & Aflag.Hasdefault) == 0) {
          RemoveAttribute(type);
        }
        else {
          switch (attList.Domain.Type) {
          case ValueType.Int:
            SetAttribute(type, attList.DefaultInt, 0);
            break;
          case ValueType.Double:
            SetAttribute(type, attList.DefaultDouble, 0);
            break;
          case ValueType.Keyword:
          case ValueType.String:
          case ValueType.Reference:
          case ValueType.Function:
            SetAttribute(type, attList.DefaultString, 0);
            break;
          }
        }
      }
    }

    /// <summary>
    /// Gets the count of the attribute instances in this object.
    /// </summary>
    /// <param name="type">Attribute type</param>
    /// <returns>The count of instances, -1 when attribute list itself or
    /// the attribute list is missing, else size of the list</returns>
    public int GetAttributeCount(string type) {
      // -1 means absent. Stored lists are never empty because RemoveAttribute drops them when they
      // empty.
      if (Attributes == null) {
        return -1;
      }
      else if (!Attributes.ContainsKey(type)) {
        return -1;
      }
      return Attributes[type].Count;
    }

    /// <summary>
    /// Checks whether the attribute with specified type equals given int value.
    /// </summary>
    /// <param name="value">Value to test with attribute of this object</param>
    /// <param name="type">Type of the attribute to test</param>
    /// <param name="nr">Ordinal number of the attribute. This must be
    /// zero when attribute isn't repeatable</param>
    /// <returns>True when the attribute of this object matches with
    /// the given value</returns>
    public bool Equals(int value, string type, int nr = 0) {
      // Unboxing throws when the value is null or not a boxed int.
      int v = (int) this.GetAttribute(type, nr);
      return (v == value);
    }

    /// <summary>
    /// Checks whether the attribute with specified type equals given double value.
    /// </summary>
    /// <param name="value">Value to test with attribute of this object</param>
    /// <param name="type">Type of the attribute to test</param>
    /// <param name="nr">Ordinal number of the attribute. This must be
    /// zero when attribute isn't repeatable</param>
    /// <returns>True when the attribute of this object matches with
    /// the given value</returns>
    public bool Equals(double value, string type, int nr=0) {
      // A double attribute with no default unboxes from float and throws here.
      double v = (double) this.GetAttribute(type, nr);
      return value.Equals(v);
    }

    /// <summary>
    /// Checks whether the attribute with specified type equals given
    /// string value or keyword value.
    /// </summary>
    /// <param name="value">Value to test with attribute of this object</param>
    /// <param name="type">Type of the attribute to test</param>
    /// <param name="nr">Ordinal number of the attribute. This must be
    /// zero when attribute isn't repeatable</param>
    /// <param name="sc">One of comparison types. Defaults to
    /// <code>InvariantCultureIgnoreCase</code></param>
    /// <returns>True when the attribute of this object matches with
    /// the given value</returns>
    public bool Equals(string value, string type, int nr=0,
      StringComparison sc=StringComparison.InvariantCultureIgnoreCase) {
      string  v;

      v = (string) this.GetAttribute(type, nr);
      // A null argument is compared as an empty string, which matches the String default for an
      // unset attribute.
      if (value == null) {
        value = String.Empty;
      }
      return value.Equals(v, sc);
    }


    ///<summary>
    /// Return the type (grammarfile context) of the given attribute
    /// </summary>
    /// <param name="type">Type of the attribute to test</param>
    public ValueType GetValueType(string type) {
      var result = ValueType.Bad;

      if (!HasAttribute(type)) {
        throw new Exception("GetAttribute: illegal attribute '" + type +
                           "' of object '" + Type + "'");
      }

      // Return type based on in grammar
      if (Resource.Grammar != null && Resource.Grammar.Objects.ContainsKey(Type)) {
        result = Objects.Attributes[type].Domain.Type;
      }

      return result;
    }
  }
}
