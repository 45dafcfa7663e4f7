namespace Brimeto.Technology.Rkit {
  using System;
  using System.Collections.Generic;
  public partial class Robject {

    int _index;
    string _type;

    /// <summary>
    /// Constructor for Robject class. Inits members.
    /// </summary>
    /// <param name="resource">Parent collection</param>
    /// <param name="type">Type of this Robject</param>
    /// <param name="name">Name of this Robject</param>
    public Robject(Resource resource, string type, string name) {
      // An index of -1 means never detached, so Attach appends.
      _index = -1;
      Parent = null;
      Resource = resource;
      Type = type;
      Name = name;
      SetDefaults();
    }

    /// <summary>
    /// Constructor for Robject class. Inits members and
    /// adds this instance to parent's child list.
    /// </summary>
    /// <param name="parent">Parent collection</param>
    /// <param name="type">Type of this Robject</param>
    /// <param name="name">Name of this Robject</param>
    public Robject(Robject parent, string type, string name) {
      _index = -1;
      Parent = parent;
      // The parent is stored but this constructor does not add itself to the parent's ChildList.
      // AddChild does that.
      Resource = Parent.Resource;
      Type = type;
      Name = name;
      SetDefaults();
    }

    /// <summary>
    /// The attributes of this object.
    /// </summary>
    public Dictionary<string, List<object>> Attributes {
      get;
      private set;
    }

    /// <summary>
    /// The child objects of this object
    /// </summary>
    public List<Robject> ChildList {
      get;
      set;
    }

    /// <summary>
    /// Name of this Robject.
    /// </summary>
    public string Name {
      get;
      set;
    }

    ObjectList _objectList;

    /// <summary>
    /// Parent object of this object
    /// </summary>
    public Robject Parent {
      get;
      set;
    }

    /// <summary>
    /// The resource of this object.
    /// </summary>
    protected Resource Resource {
      get;
      set;
    }

    /// <summary>
    /// Object's type.
    /// </summary>
    public string Type {
      get {
        return _type;
      }

      set {
        _type = value;
        // The grammar lookup is cached, so later Objects reads skip the hashtable lookup.
        if (Resource.Grammar != null && Resource.Grammar.Objects.ContainsKey(_type)) {
          _objectList = Resource.Grammar.Objects[_type] as ObjectList;
        }
        else {
          _objectList = null;
        }
      }
    }

    /// <summary>
    /// Object type's attribute list
    /// </summary>
    protected ObjectList Objects {
      get {
        // cache objectlist
        if (_objectList == null && Resource.Grammar != null &&
            Resource.Grammar.Objects.ContainsKey(Type)) {
            _objectList =  Resource.Grammar.Objects[_type] as ObjectList;
        }

        return _objectList;
      }
    }

    /// <summary>
    /// Sets the attributes of this object to the default values given in
    /// grammar. Attributes without default value are removed.
    /// </summary>
    private void SetDefaults() {
      // Resource must be set before SetDefaults runs, since it reads the grammar.
      if (Resource.Grammar != null && Objects != null) {
        foreach (KeyValuePair<string, AttributeList> kv in Objects.Attributes) {
          AttributeList attList = kv.Value;
          string key = kv.Key;

          if ((attList.Flags & Aflag.Hasdefault) == 0) {
            RemoveAttribute(key);
          }
          else {
            switch (attList.Domain.Type) {
            case ValueType.Int:
              SetAttribute(key, attList.DefaultInt, 0);
              break;
            case ValueType.Double:
              SetAttribute(key, attList.DefaultDouble, 0);
              break;
            case ValueType.Keyword:
            case ValueType.String:
            case ValueType.Reference:
            case ValueType.Function:
              SetAttribute(key, attList.DefaultString, 0);
              break;
            }
          }
        }
      }
    }

    /// <summary>
    /// Add child to existing child list. Returns added instance.
    /// </summary>
    /// <param name="robject">A new child for this object</param>
    /// <param name="check">Check that adding is legit</param>
    /// <returns>A new child of this object</returns>
    public Robject AddChild(Robject robject, bool check=true) {
      if (check && Resource.Grammar != null) {
        // Without a grammar any child type is accepted.
        if (Objects == null || !Objects.Children.ContainsKey(robject.Type)) {
          throw new ArgumentException("Illegal child '" + robject.Type +
            "' for '" + Type + "' object");
        }
      }

      if (ChildList == null) {
        ChildList = new List<Robject>();
      }
      ChildList.Add(robject);
      Resource.HasChanges = true;
      return robject;
    }

    /// <summary>
    /// Add child to existing child list. Returns added instance.
    /// </summary>
    /// <param name="type">Type of the new child</param>
    /// <param name="name">Name of the new child</param>
    /// <param name="check">Check that adding is legit</param>
    /// <returns>A new child of this object</returns>
    public Robject AddChild(string type, string name, bool check=true) {
      return AddChild(new Robject(this, type, name), check);
    }

    /// <summary>
    /// Temporarily detaches an object from its position in the tree of
    /// resource. The object is reinserted to the same position with
    /// Attach -routine.
    /// </summary>
    public void Detach() {
      // The position is remembered so Attach can reinsert the object at the same place.
      _index = Parent.ChildList.IndexOf(this);
      Parent.ChildList.Remove(this);
    }

    /// <summary>
    /// Attaches previously detached object back to its previous position.
    /// </summary>
    public void Attach() {
      // When the list has shrunk below the saved index, the object is appended instead.
      if (_index == -1 || _index > Parent.ChildList.Count) {
        Parent.ChildList.Add(this);
      }
      else {
        Parent.ChildList.Insert(_index, this);
      }
    }

    /// <summary>
    /// Deletes all the children and then this object.
    /// This object is removed from its parent.
    /// </summary>
    public void Delete() {
      Parent.ChildList.Remove(this);
      Resource.HasChanges = true;
      // The parent's list is set to null when it empties, matching the null-means-no-children rule
      // used elsewhere.
      if (Parent.ChildList.Count == 0) {
        Parent.ChildList = null;
      }

      // Each child's Delete removes it from this list and sets the list to null when it empties,
      // which ends the loop.
      while (ChildList != null) {
        ChildList[0].Delete();
      }
    }

    /// <summary>
    /// Returns an instance of child with specified type and name.
    /// </summary>
    /// <param name="name">Name of the child
    /// </param>
    /// <returns>An instance of the child or null if not found</returns>
    public Robject Find(string name) {
      return Find(null, name);
    }

    /// <summary>
    /// Returns an instance of child with specified type and name.
    /// </summary>
    /// <param name="type">Type of the child</param>
    /// <param name="name">Name of the child
    /// </param>
    /// <returns>An instance of the child or null if not found</returns>
    public Robject Find(string type, string name) {
      // The search is breadth-first only at the first level; deeper levels are searched
      // depth-first. A null type matches any type.
      if (ChildList != null) {
        // search direct children first
        foreach (Robject o in ChildList) {
          if ((type == null || o.Type == type) &&
              o.Name == name) {
            return o;
          }
        }

        // then search grandchildren and so on
        foreach (Robject o in ChildList) {
          Robject t = o.Find(type, name);
          if (t != null) {
            return t;
          }
        }
      }
      return null;
    }

    /// <summary>
    /// Creates a copy of this object. All attributes are copied too.
    /// </summary>
    /// <param name="parent">Parent of the copy</param>
    /// <param name="name">Name of the copy</param>
    /// <param name="shallowCopy">When set to true, child objects aren't recursively copied,
    /// but are just added to the parent with <code>AddChild</code>. When false,
    /// child objects are recursively copied too with same name.</param>
    /// <returns>A new copy of this object</returns>
    public Robject Copy(Robject parent, string name, bool shallowCopy=false) {
      Robject o;

      if (parent == null) {
        o = new Robject(Resource, Type, name);
        Resource.Add(o);
      }
      else {
        o = new Robject(parent, Type, name);
        // Grammar checks are skipped because the copy has the same type as an already-placed
        // object.
        parent.AddChild(o, false);
      }
      Resource.HasChanges = true;

      if (Attributes != null) {
        foreach (string key in Attributes.Keys) {
          // Values go through GetAttribute, so a null slot is copied as its grammar default.
          for (int i = 0, size = Attributes[key].Count; i < size; i++) {
            o.SetAttribute(key, GetAttribute(key, i), i);
          }
        }
      }

      if (ChildList != null) {
        foreach (Robject child in ChildList) {
          if (!shallowCopy) {
            child.Copy(o, child.Name, false);
          }
          else {
            o.AddChild(child);
          }
        }
      }

      return o;
    }
  }
}
