/*
 * Defines the shared grammar for AIL message resources: two object types, string and string_utf8,
 * with the same attribute set, where ENTRY values are tuples and LANGUAGE values are names. Init
 * fills a static object table, so every Grammar instance sees the same registrations. The Dao and
 * Daa ids are also the words MsgLib compares against when it scans AID files.
 */
using Brimeto.Technology.Rkit;
using System.Collections;

namespace Tekla.Technology.Akit {
	/// <summary>
	/// AIL grammar.
	/// </summary>
	class Grammar : IGrammar {
        
		public Hashtable Objects => objects;

        /// <summary>
        /// Static, so the table filled by Init is shared by every Grammar instance and returned by
        /// each instance's Objects.
        /// </summary>
        static Hashtable objects = new Hashtable();
        static Domain intDomain = new Domain(ValueType.Int, null, null, "intDomain");
		static Domain doubleDomain = new Domain(ValueType.Double, null, null, "doubleDomain");
		static Domain stringDomain = new Domain(ValueType.String, null, null, "stringDomain");
		static Domain pointerDomain = new Domain(ValueType.Pointer, null, null, "pointerDomain");
		static Domain nameDomain = new Domain(ValueType.Name, null, null, "nameDomain");
		static Domain functionDomain = new Domain(ValueType.Function, null, null, "functionDomain");
		static Domain pfunctionDomain = new Domain(ValueType.Pfunction, null, null, "pfunctionDomain");
		static string[] booleanDomainKeywords = { Dac.False, Dac.True, Dac.Nil };
		static Domain booleanDomain = new Domain(ValueType.Keyword, booleanDomainKeywords, null, "booleanDomain");
		/// <summary>
		/// These two string domains carry the LANGUAGE and ENTRY ids and make up the tuple domain
		/// of ENTRY values, matching the ("language", "text") pairs that MsgSaveAil writes.
		/// </summary>
		static Domain tmpDomain_000000 = new Domain(ValueType.String, null, Daa.Language, "tmpDomain_000000");
		static Domain tmpDomain_000001 = new Domain(ValueType.String, null, Daa.Entry, "tmpDomain_000001");
		static Domain[] entryDomainList = { tmpDomain_000000, tmpDomain_000001, null };
		static Domain entryDomain = new Domain(ValueType.Tuple, entryDomainList, null, "entryDomain");
        /// <summary>
        /// string and string_utf8 get identical attribute lists, so the two types differ only in
        /// their id.
        /// </summary>
        static AttributeList[] stringAttributes = { new AttributeList(Daa.Entry, entryDomain, 3, -1, -1d, null), new AttributeList(Daa.Language, nameDomain, 3, -1, -1d, null), new AttributeList(Daa.Note, stringDomain, 0, -1, -1d, null), new AttributeList(Daa.Userdata, stringDomain, 0, -1, -1d, null), new AttributeList(Daa.Definedinfile, intDomain, 0, -1, -1d, null), new AttributeList(Daa.Definedinrow, intDomain, 0, -1, -1d, null), new AttributeList(Daa.Templateid, intDomain, 12, -1, -1d, null) };
        static AttributeList[] string_utf8Attributes = { new AttributeList(Daa.Entry, entryDomain, 3, -1, -1d, null), new AttributeList(Daa.Language, nameDomain, 3, -1, -1d, null), new AttributeList(Daa.Note, stringDomain, 0, -1, -1d, null), new AttributeList(Daa.Userdata, stringDomain, 0, -1, -1d, null), new AttributeList(Daa.Definedinfile, intDomain, 0, -1, -1d, null), new AttributeList(Daa.Definedinrow, intDomain, 0, -1, -1d, null), new AttributeList(Daa.Templateid, intDomain, 12, -1, -1d, null) };

        /// <summary>
        /// Registers both string object types under their ids; calling it again replaces the same
        /// two entries.
        /// </summary>
        public void Init() {
            Objects[Dao.String] = new ObjectList(
                Dao.String,
                Dao.String,
                null,
                64,
                stringAttributes,
                null);
            Objects[Dao.String_utf8] = new ObjectList(
                Dao.String_utf8,
                Dao.String_utf8,
                null,
                64,
                string_utf8Attributes,
                null);
        }
    }

	/// <summary>
	/// AIL object Ids
	/// </summary>
	public class Dao {
		public const string Nil = null;
		/// <summary>
		/// Must stay equal to the literals "string" and "string_utf8" that MsgLib compares object
		/// types against.
		/// </summary>
		public const string String = "string";
		public const string String_utf8 = "string_utf8";
	}

	/// <summary>
	/// AIL attribute Ids
	/// </summary>
	public class Daa {
		public const string Nil = null;
		/// <summary>
		/// ENTRY and LANGUAGE must stay equal to the attribute names that MsgLib switches on when
		/// scanning AID files.
		/// </summary>
		public const string Entry = "ENTRY";
		public const string Language = "LANGUAGE";
		public const string Note = "NOTE";
		public const string Userdata = "USERDATA";
		public const string Definedinfile = "DEFINEDINFILE";
		public const string Definedinrow = "DEFINEDINROW";
		public const string Templateid = "TEMPLATEID";
	}

	/// <summary>
	/// AIL attribute keyword Ids
	/// </summary>
	public class Dac {
		public const string Nil = null;
		public const string False = "FALSE";
		public const string True = "TRUE";
	}
}
