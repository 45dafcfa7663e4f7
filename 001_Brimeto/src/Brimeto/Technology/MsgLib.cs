/*
 * Loads named text strings for each language from AIL text resources, binary AID files and XML
 * tables, and looks them up by name and language. AIL and XML strings go straight into
 * _ailLanguages. AID files are scanned once in memory, and only the file position of each string
 * is kept in _languages, so the text is read from disk on the first lookup and then cached in
 * _ailLanguages. MsgReadFiles loads in the background, and each per-file loader task stays in
 * _loadTasks while it runs, which lets GetString wait up to ten seconds for pending loads after a
 * miss. The grammar used to parse and write AIL is created lazily and shared by every instance.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Threading.Tasks;
using System.Collections.Concurrent;
using System.Linq;
using System.Data;
using System.Xml;
using Brimeto.Technology.Rkit;
using Tekla.Technology.Akit;

namespace Brimeto.Technology {
	/// <summary>
	/// MsgLib is a library for reading localized strings from AIL and AID files.<para/>
	/// The general usage of this class is:
	/// <list type="number">
	/// <item>The class is initialized (MsgLib msgLib = new MsgLib();)</item>
	/// <item>Messages are loaded from files by calling MsgLib method, for example:<para/>
	/// msgLib.MsgReadFiles(new string[] { "path/to/file1.ail", "path/to/file2.ail" }, new string[] { "path/to/template1", "path/to/template2" })</item>
	/// <item>The desired language should be selected:<para/>
	/// msgLib.Language = "ENGLISH"</item>
	/// <item>Messages can be obtained by name:<para/>
	/// string str = msgLib.GetString("MODEL_OBJECT_STRING")</item>
	/// </list>	
	/// The file reading functions will return immediately, starting an asynchronous read process, and the initial
	/// GetString calls will not show correct strings.
	/// </summary>	
	public class MsgLib {
		/// <summary>
		/// Records where an AID string's text starts so it can be read later: Offset is a byte
		/// position in the file registered under FileIndex in _files, and IsUtf8 selects UTF-8
		/// decoding instead of Encoding.
		/// </summary>
		class Entry {
			/// <summary>
			/// An Offset of -1 makes GetStringInt return an empty string without opening the file.
			/// </summary>
			public int Offset;
			public int FileIndex;
			public bool IsUtf8;
		}

		/// <summary>
		/// Maps language to name to Entry for AID strings whose text has not been read yet;
		/// GetStringInt removes an entry when it reads the text.
		/// </summary>
		private readonly ConcurrentDictionary<string, ConcurrentDictionary<string, object>> _languages;
		/// <summary>
		/// Maps language to name to text; it is filled by AIL and XML loading and by cached AID
		/// reads, and every lookup checks it before _languages.
		/// </summary>
		private readonly ConcurrentDictionary<string, ConcurrentDictionary<string, string>> _ailLanguages;
		/// <summary>
		/// Maps file index to AID path, so a lazy read can reopen the file an Entry came from.
		/// </summary>
		private readonly ConcurrentDictionary<int, string> _files;
		/// <summary>
		/// Used as a concurrent set of running loader tasks; only the keys matter.
		/// </summary>
		private readonly ConcurrentDictionary<Task, Task> _loadTasks = new ConcurrentDictionary<Task, Task>();
		private int _currentFileIndex;
		/// <summary>
		/// Static, so all instances share the one grammar that the first read or save method
		/// creates.
		/// </summary>
		private static Grammar _msgGrammar;
		private const string MsgAidSupported = "RES 1.0";
		/// <summary>
		/// Message event handler
		/// </summary>
		public event EventHandler<string> MessageReceived;
		/// <summary>
		/// Current language
		/// </summary>
		public string Language { get; set; }

		/// <summary>
		/// KeyStringEnumerator for empty or current Language.
		/// <example>Use:
		/// <code>
		/// MsgReadFiles(
		///		new string[] {
		///			@"path\msg_main.ail",
		///		}, new string[] {
		///			templatesPath
		///		});
		///
		/// bool monitorsWereEnabled = false;
		/// bool monitorPendingChangesDrawingWasEnabled = false;
		/// bool monitorPendingChangesViewPlanDrawingWasEnabled = false;
		/// bool monitorPendingChangesGADrawingWasEnabled = false;
		/// bool monitorPendingChangesDWGWasEnabled = false;
		/// 
		/// Optimizer.DisableAllPendingChangesMonitors(out monitorsWereEnabled, out monitorPendingChangesDrawingWasEnabled, out monitorPendingChangesViewPlanDrawingWasEnabled, out monitorPendingChangesGADrawingWasEnabled, out monitorPendingChangesDWGWasEnabled);
		/// 
		/// IEnumerator keyStringEnumerator = msgLib.KeyStringEnumerator;
		/// 
		/// while (keyStringEnumerator.MoveNext()) {
		/// 	string key = keyStringEnumerator.Current;
		/// 
		/// 	try {
		/// 		RegistryResourceEntry resourceEntry = new RegistryResourceEntry(key);
		/// 
		/// 		resourceEntry.SetStringValue(msgLib.GetString(key));
		/// 	} catch (SecurityException ex) {
		/// 		Debug.Fail(ex.Message);
		/// 	}
		/// }
		/// Optimizer.RestoreAllPendingChangesMonitors(monitorsWereEnabled, monitorPendingChangesDrawingWasEnabled, monitorPendingChangesViewPlanDrawingWasEnabled, monitorPendingChangesGADrawingWasEnabled, monitorPendingChangesDWGWasEnabled);
		/// </code>
		/// </example>
		/// </summary>
		public IEnumerator<string> KeyStringEnumerator {
			// The iterator body runs only on the first MoveNext, so it sees Language and the
			// dictionaries as they are at that moment, not when the property was read.
			get {
				IEnumerable<string> names = null;

				// With no language selected, names from every language in both stores are merged;
				// Union drops duplicates, so a name defined in two languages appears once.
				if (string.IsNullOrEmpty(Language)) {
					var collectedKeysAilLanguages = new List<string>();
					foreach (var value in _ailLanguages.Values) {
						collectedKeysAilLanguages = collectedKeysAilLanguages.Union(value.Keys).ToList();
					}

					var collectedKeysLanguages = new List<string>();
					foreach (var value in _languages.Values) {
						collectedKeysLanguages = collectedKeysLanguages.Union(value.Keys).ToList();
					}

					names = collectedKeysAilLanguages.Union(collectedKeysLanguages).AsEnumerable();
				} else {
					var currentLanguage = Language;
					// An unknown language yields an empty sequence rather than failing.
					if (!_ailLanguages.TryGetValue(currentLanguage, out var valueResource))
						valueResource = new ConcurrentDictionary<string, string>();

					if (!_languages.TryGetValue(currentLanguage, out var valueFileInfos))
						valueFileInfos = new ConcurrentDictionary<string, object>();
					names = valueResource.Keys.Union(valueFileInfos.Keys);
				}

				foreach (var name in names) {
					yield return name;
				}
			}
		}

		/// <summary>
		/// [] indexer.
		/// </summary>
		/// <param name="name">Name of the string</param>
		/// <param name="language">Language of the translation</param>
		public string this[string name, string language] {
			get {
				return GetString(name, language);
			}
		}

		/// <summary>
		/// [] indexer.
		/// </summary>
		/// <param name="name">Name of the string</param>		
		public string this[string name] {
			get {
				return GetString(name);
			}
		}

		/// <summary>
		/// String charset encoding.
		/// </summary>
		public Encoding Encoding { get; set; }

		/// <summary>
		/// Initializes the new instance of the <see cref="MsgLib"/>
		/// </summary>
		public MsgLib() {
			_ailLanguages = new ConcurrentDictionary<string, ConcurrentDictionary<string, string>>();
			_languages = new ConcurrentDictionary<string, ConcurrentDictionary<string, object>>();
			_files = new ConcurrentDictionary<int, string>();
			_currentFileIndex = 0;
			Language = "";
			Encoding = Encoding.Default;
		}

		/// <summary>
		/// Initializes the new instance of the <see cref="MsgLib"/>
		/// </summary>
		/// <param name="filename">Text string file.</param>
		public MsgLib(string filename)
			: this() {
			// These replace the dictionaries built by the chained constructor with new empty ones;
			// the AID file is then read before the constructor returns.
			_ailLanguages = new ConcurrentDictionary<string, ConcurrentDictionary<string, string>>();
			_languages = new ConcurrentDictionary<string, ConcurrentDictionary<string, object>>();
			_currentFileIndex = 0;
			MsgReadAid(filename);
		}

		/// <summary>
		/// Checks if given name is valid AIL identifier.
		/// </summary>
		/// <param name="name">Name</param>
		/// <returns></returns>
		public static bool IsName(string name) {
			// Each character must be an underscore, hyphen, dot or letter, and digits are accepted
			// only after the first position, so "A1" is a name and "1A" is not.
			for (var i = 0; i < name.Length; i++) {
				var chr = name[i];
				if (chr != '_' && chr != '-' && chr != '.' && !char.IsLetter(chr) && (i == 0 || !char.IsNumber(chr))) {
					return false;
				}
			}

			// An empty string has no character to reject and counts as a name.
			return true;
		}

		/// <summary>
		/// Reads strings from given AID file.
		/// </summary>
		/// <param name="filename">AID file to read</param>
		public void MsgReadAid(string filename) {
			// The path is registered before reading because StoreEntries records this index in
			// each Entry; it is removed again if reading fails.
			var currentFileIndex = _currentFileIndex++;
			_files.TryAdd(currentFileIndex, filename);
			if (!MsgReadAidInt(filename, currentFileIndex)) {
				_files.TryRemove(currentFileIndex, out var val);
			}
		}

		/// <summary>
		/// Reads strings from given AIL file.
		/// </summary>
		/// <param name="filename">AIL file to read</param>
		/// <param name="includeDirs">Paths used to search for included files</param>
		public void MsgReadAil(string filename, string[] includeDirs = null) {
			// Synchronous load; exceptions are reported through MessageReceived instead of being
			// thrown.
			try {
				var resource = new Resource();
				resource.Encoding = Encoding;
				if (_msgGrammar == null) {
					_msgGrammar = new Grammar();
				}

				resource.SetGrammar(_msgGrammar, Language, true);
				resource.LoadAsText(filename, includeDirs);
				ParseAilStrings(resource);
			} catch (Exception ex) {
				MessageReceived?.Invoke(this, ex.ToString());
			}
		}

		/// <summary>
		/// Reads language definition and strings from given files.
		/// </summary>
		/// <param name="filenames">Paths to files</param>
		/// <param name="includeDirs">Paths used to search for included files</param>
		public void MsgReadFiles(string[] filenames, string[] includeDirs = null) {
			// The grammar is created here on the caller's thread because the background AIL
			// loaders use _msgGrammar without creating it.
			if (_msgGrammar == null) {
				_msgGrammar = new Grammar();
			}

			// Returns at once; this outer task is not put in _loadTasks, so a GetString call made
			// before the loop reaches a file does not wait for that file.
			Task.Run(() => {
				foreach (string filename in filenames) {
					if (File.Exists(filename)) {
						// Each *Int call starts its own loader and returns at its first await, so
						// the files load concurrently and, for a name found in several files, the
						// load that stores it last wins; missing files and other extensions are
						// skipped silently.
						if (Path.GetExtension(filename).Equals(".aid", StringComparison.InvariantCultureIgnoreCase)) {							
							MsgReadAidInt(filename);
						} else if (Path.GetExtension(filename).Equals(".ail", StringComparison.InvariantCultureIgnoreCase)) {							
							MsgReadAilInt(filename, includeDirs);
						}
					}
				}
			});
		}

		/// <summary>
		/// Writes strings to file.
		/// </summary>
		/// <param name="filename">Output file</param>
		/// <param name="strings">Names and values</param>
		public void MsgSaveAil(string filename, Dictionary<string, Dictionary<string, string>> strings) {
			// The outer key is the string's name and the inner dictionary maps language to text.
			Resource resource = new Resource();
			resource.Encoding = Encoding;
			if (_msgGrammar == null) {
				_msgGrammar = new Grammar();
			}

			resource.SetGrammar(_msgGrammar, null, false);
			// Encoding defines no == operator, so this is a reference check, and only the shared
			// Encoding.UTF8 instance selects string_utf8 objects.
			string objectId = Encoding == Encoding.UTF8 ? Dao.String_utf8 : Dao.String;
			foreach (var key in strings) {
				var obj = resource.Add(objectId, key.Key);
				// i numbers the ENTRY values of one object, so a name with ENGLISH and GERMAN
				// texts gets ENTRY values 0 and 1.
				var i = 0;
				foreach (var key2 in strings[key.Key]) {
					// Each value becomes one ENTRY list value ("language", "text") at index i;
					// backslashes and quotes inside the text are escaped.
					obj.SetAttribute(Daa.Entry, string.Format("(\"{0}\", \"{1}\")", key2.Key, key2.Value?.Replace(@"\", @"\\").Replace("\"", "\\\"")), i++);
				}
			}
			// The file is written with the same Encoding the resource was given.
			resource.SaveAsText(filename, Encoding);
		}

		/// <summary>
		/// Gets (localized) string content by name
		/// </summary>
		/// <param name="name">The name of string</param>
		/// <returns>(Possibly localized) string</returns>
		public string GetString(string name) {
			// With no language selected, the result is an empty string and no lookup is made.
			if (Language.Length > 0) {
				return GetString(name, Language);
			}

			return string.Empty;
		}

		/// <summary>
		/// Gets language-specific string content by name
		/// </summary>
		/// <param name="name">The name of string</param>
		/// <param name="language">Language</param>
		/// <returns>String in given language</returns>
		public string GetString(string name, string language) {
			// Pending loads are sampled before the lookup, so waiting happens only if loads were
			// running at that moment.
			var hasLoadTasks = _loadTasks.Any();

			var getStringResult = GetStringInt(name, language, out var valueResult);

			// On a miss while loads are pending, waits up to 10 seconds for the tasks running now,
			// then looks once more; tasks started later are not waited for.
			if (!getStringResult && hasLoadTasks) {
				var loads = _loadTasks.Keys.ToArray();
				if (loads.Any()) {
					Task.WaitAll(loads, /* 10 s */ 10 * 1000);
				}

				GetStringInt(name, language, out valueResult);
			}

			// A name that is still missing yields an empty string, because GetStringInt sets one
			// on every miss.
			return valueResult;
		}

		/// <summary>
		/// Gets all loaded languages
		/// </summary>
		/// <returns>Loaded languages</returns>
		public List<string> GetLanguages() {
			// Languages from both stores, without duplicates; an AID language appears only after
			// its file has been scanned.
			return _ailLanguages.Keys.Union(_languages.Keys).ToList();
		}

		/// <summary>
		/// Async void wrapper: the caller continues once the loader has started. The task stays in
		/// _loadTasks until the read ends, then the path is dropped from _files on failure and the
		/// task is removed.
		/// </summary>
		private async void MsgReadAidInt(string filename) {
			var isReadOk = true;
			var currentFileIndex = _currentFileIndex++;

			_files.TryAdd(currentFileIndex, filename);
			var loader = Task.Run(() => {
				isReadOk = MsgReadAidInt(filename, currentFileIndex);
			});

			_ = _loadTasks.TryAdd(loader, loader);

			await loader;

			if (!isReadOk) {
				_ = _files.TryRemove(currentFileIndex, out var val);
			}

			_ = _loadTasks.TryRemove(loader, out var val1);
		}

		/// <summary>
		/// Scans an AID file and records where the text of each matching string object lies,
		/// without decoding that text; it returns false after reporting any exception.
		/// </summary>
		private bool MsgReadAidInt(string filename, int currentFileIndex) {
			var loadSuccessfull = true;
			MemoryStream fs = null;
			BinaryReader binaryReaderInt = null;
			try {
				// The whole file is copied into memory so the many seeks below stay off the disk;
				// only GetStringInt opens the file again.
				fs = new MemoryStream();
				using (var protoStream = new FileStream(filename, FileMode.Open, FileAccess.Read)) {
					protoStream.CopyTo(fs);
				}

				binaryReaderInt = new BinaryReader(fs, Encoding);

				var fileLength = fs.Length;
				var data = new byte[1];
				var i = 0;
				var ok = 0;
				var number = 0;
				fs.Seek(0, SeekOrigin.Begin);
				_ = binaryReaderInt.Read(data, 0, 1);
				// First pass: counts space and newline separators, and after the second one the
				// decimal digits build a number that a following space completes. For "X Y\n12 "
				// the newline makes the count 2, the digits give 12 and the space sets i to 12;
				// any other byte there stops the pass with i still 0.
				for (var fileIndex = 0; fileIndex < fileLength; fileIndex++) {
					var chr = (char) data[0];
					if (ok >= 2 && chr != ' ' && (chr < '0' || chr > '9')) {
						break;
					}
					if (ok >= 2 && chr == ' ') {
						i = number;
						break;
					}
					if (chr == ' ' || chr == '\n') {
						ok++;
					}
					if (ok >= 2 && chr >= '0' && chr <= '9') {
						number = number * 10 + (chr - '0');
					}
					_ = binaryReaderInt.Read(data, 0, 1);
				}

				// offsets[1..i] will hold the starts of i NUL-terminated words and offsets[i+1]
				// the first byte after the last word; offsets[0] keeps the word count.
				var offsets = new int[i + 2];
				int[] buffer = new int[1], buffer2 = new int[1];
				offsets[0] = i;
				var l = 0;
				fs.Seek(0, SeekOrigin.Begin);
				_ = binaryReaderInt.Read(data, 0, 1);
				var offsetIndex = 1;
				var separatorCount = 0;
				// Second pass from the start: offsets[1] becomes the byte after the third
				// separator, the one that ended the count.
				while (offsetIndex < 2) {
					if (data[0] == 32 || data[0] == 10) {
						separatorCount++;
					}
					if (separatorCount > 2 && (data[0] == 32 || data[0] == 10)) {
						offsets[offsetIndex] = l + 1;
						offsetIndex++;
					}
					l++;
					_ = binaryReaderInt.Read(data, 0, 1);
				}

				// Each NUL byte closes a word and marks where the next begins. Header "X Y 2 "
				// (bytes 0-5) followed by "string\0NAME\0" gives offsets[1]=6, offsets[2]=13 and
				// offsets[3]=18, the structure start.
				while (offsetIndex <= i + 1 && l < fileLength) {
					if (data[0] == 0) {
						offsets[offsetIndex] = l + 1;
						offsetIndex++;
					}
					l++;
					_ = binaryReaderInt.Read(data, 0, 1);
				}

				var byteBuffer = new List<byte>(128);
				var offset = 0;
				// The structure after the word table is scanned byte by byte until '$' or the end
				// of the data.
				var structureStart = offsets[i + 1];
				fs.Seek(structureStart, SeekOrigin.Begin);
				_ = binaryReaderInt.Read(data, 0, 1);
				var streamLength = fs.Length;
				var character = (char) data[0];
				// offset counts the structure bytes consumed so far and is used to return to the
				// structure after a jump into the word table.
				while (character != '$' && structureStart + offset < streamLength) {
					// 'O' opens an object whose type is a word id; only string and string_utf8
					// objects are examined further.
					if (character == 'O') {
						// Ids index offsets; ReadId turns out-of-range ids into 0.
						var id = ReadId(binaryReaderInt, ref offset, structureStart, i);

						_ = fs.Seek(offsets[id], SeekOrigin.Begin);
						var value = ReadString(binaryReaderInt, byteBuffer);
						_ = fs.Seek(structureStart + offset, SeekOrigin.Begin);
						if (value == "string" || value == "string_utf8") {
							string attrName;
							var isUtf8 = value == "string_utf8";
							var attrCount = 0;
							// The object's name is also a word id; its text is read only in
							// StoreEntries.
							var nameId = ReadId(binaryReaderInt, ref offset, structureStart, i);
							_ = binaryReaderInt.Read(data, 0, 1);
							character = (char) data[0];
							offset++;
							// Attributes marked 'A' follow until the closing 'o'. ENTRY and
							// LANGUAGE each give a count and then that many word ids, stored as
							// word offsets in buffer and buffer2; other bytes are passed over one
							// at a time.
							while (character != 'o') {
								if (character == 'A') {
									var attrId = ReadId(binaryReaderInt, ref offset, structureStart, i);
									var position = fs.Position;
									_ = fs.Seek(offsets[attrId], SeekOrigin.Begin);
									attrName = ReadString(binaryReaderInt, byteBuffer);
									_ = fs.Seek(position, SeekOrigin.Begin);

									switch (attrName) {
										case "ENTRY":
											attrCount = ReadId(binaryReaderInt, ref offset, structureStart, i);
											buffer = new int[attrCount];
											ReadAttr(binaryReaderInt, data, ref offset, offsets, structureStart, buffer, attrCount, i);
											break;
										case "LANGUAGE":
											attrCount = ReadId(binaryReaderInt, ref offset, structureStart, i);
											buffer2 = new int[attrCount];
											ReadAttr(binaryReaderInt, data, ref offset, offsets, structureStart, buffer2, attrCount, i);
											break;
									}
								}

								offset++;
								_ = binaryReaderInt.Read(data, 0, 1);
								character = (char) data[0];
							}

							// ENTRY and LANGUAGE values are paired by position; attrCount is the
							// count of whichever of the two was read last, and buffer and buffer2
							// keep their contents from an earlier object when this one lacks the
							// attribute.
							StoreEntries(currentFileIndex, fs, binaryReaderInt, offsets, buffer, buffer2, nameId, attrCount, isUtf8);
						}
					}

					offset++;
					if (structureStart + offset >= streamLength) {
						break;
					}
					_ = binaryReaderInt.Read(data, 0, 1);
					character = (char) data[0];
				}

				fs.Close();
			} catch (Exception ex) {
				loadSuccessfull = false;
				binaryReaderInt?.Close();
				fs?.Close();
				MessageReceived?.Invoke(this, ex.ToString());
			}

			return loadSuccessfull;
		}

		/// <summary>
		/// Background AIL load, tracked in _loadTasks the same way as the AID loader; load and
		/// parse errors inside the try are reported through MessageReceived.
		/// </summary>
		private async void MsgReadAilInt(string filename, string[] includeDirs = null) {
			var loader = Task.Run(() => {
				var resource = new Resource();
				resource.Encoding = Encoding;
				resource.SetGrammar(_msgGrammar, Language, true);
				try {
					resource.LoadAsText(filename, includeDirs);
					ParseAilStrings(resource);
				} catch (Exception ex) {
					MessageReceived?.Invoke(this, ex.ToString());
				}
			});

			_ = _loadTasks.TryAdd(loader, loader);

			await loader;

			_ = _loadTasks.TryRemove(loader, out var val);
		}

		/// <summary>
		/// Copies each string and string_utf8 object into _ailLanguages, pairing the n-th LANGUAGE
		/// value with the n-th ENTRY value. A missing name or language throws to the catch below,
		/// which reports it and skips every remaining object of this resource, while pairs already
		/// stored stay.
		/// </summary>
		private void ParseAilStrings(Resource resource) {
			try {
				foreach (var robject in resource.Objects) {
					if (robject.Type == "string" || robject.Type == "string_utf8") {
						var attributeCount = robject.GetAttributeCount(Daa.Language);
						for (var languageIndex = 0; languageIndex < attributeCount; languageIndex++) {
							var language = robject.GetAttribute(Daa.Language, languageIndex) as string;
							var entry = robject.GetAttribute(Daa.Entry, languageIndex) as string;
							if (robject.Name == null) {
								throw new SystemException("object name is null");
							}
							if (language == null) {
								throw new SystemException("language is null in object " + robject.Name);
							}
							// A name already present in that language is overwritten.
							_ = _ailLanguages.GetOrAdd(language, key => new ConcurrentDictionary<string, string>()).AddOrUpdate(robject.Name, entry, (key, oldValue) => entry);
						}
					}
				}
			} catch (Exception ex) {
				MessageReceived?.Invoke(this, ex.ToString());
			}
		}

		/// <summary>
		/// Cached or AIL text is checked first. Otherwise an AID Entry is taken out of _languages,
		/// its text is read from the file and cached in _ailLanguages, so later lookups are served
		/// by the first branch.
		/// </summary>
		private bool GetStringInt(string name, string language, out string value) {
			if (_ailLanguages.TryGetValue(language, out var strings) && strings.TryGetValue(name, out value)) {
				return true;
			}

			if (_languages.TryGetValue(language, out var values) && values.TryRemove(name, out var obj)) {
				var entry = obj as Entry;
				if (entry != null) {
					// With no registered files or an Offset of -1, the lookup fails with an empty
					// string, and the entry has already been removed from _languages.
					if (!_files.Any() || entry.Offset == -1) {
						value = string.Empty;
						return false;
					}
				}

				var byteBuffer = new List<byte>(128);
				// The file is reopened by the path recorded at scan time and read from the stored
				// offset up to the next NUL byte.
				var fileInfo = new FileStream(_files[entry.FileIndex], FileMode.Open, FileAccess.Read);

				using (var binaryReader = new BinaryReader(fileInfo, Encoding)) {
					fileInfo.Seek(entry.Offset, SeekOrigin.Begin);
					if (entry.IsUtf8) {
						value = ReadStringUTF8(binaryReader, byteBuffer);
					} else {
						value = ReadString(binaryReader, byteBuffer);
					}
				}

				fileInfo.Close();
				// Caching under the requested language is what makes the next lookup succeed in
				// the first branch.
				var strings2 = _ailLanguages.GetOrAdd(language, new ConcurrentDictionary<string, string>());
				var newValue = value;
				_ = strings2.AddOrUpdate(name, newValue, (key, oldValue) => newValue);

				return true;
			}

			value = string.Empty;
			return false;
		}

		/// <summary>
		/// For each ENTRY/LANGUAGE pair, reads the language word and keeps the pair when no
		/// Language is selected or when it equals Language ignoring case. With a Language selected
		/// only the first match is stored; with none, every language of the object is recorded.
		/// </summary>
		private void StoreEntries(int currentFileIndex, MemoryStream fs, BinaryReader binaryReader, int[] offsets, int[] entryBuffer, int[] languageBuffer, int nameId, int numberOfAttrs, bool isUtf8) {
			var byteBuffer = new List<byte>(128);
			for (var i = 0; i < numberOfAttrs; i++) {
				var position = fs.Position;
				_ = fs.Seek(languageBuffer[i], SeekOrigin.Begin);
				var value = ReadString(binaryReader, byteBuffer);
				if (string.IsNullOrEmpty(Language) || Language.Equals(value, StringComparison.CurrentCultureIgnoreCase)) {
					fs.Seek(position, SeekOrigin.Begin);
					// The dictionary is keyed by the language as spelled in the file, and
					// GetStringInt matches that key exactly.
					var strings = _languages.GetOrAdd(value, key => new ConcurrentDictionary<string, object>());
					fs.Seek(entryBuffer[i], SeekOrigin.Begin);
					SkipString(binaryReader);
					// The stored Entry is keyed by the object's name word.
					_ = fs.Seek(offsets[nameId], SeekOrigin.Begin);
					var text = ReadString(binaryReader, byteBuffer);
					fs.Seek(position, SeekOrigin.Begin);
					// Only the position of the ENTRY word is kept; GetStringInt decodes it on
					// demand.
					var nEntry = new Entry() {
						Offset = entryBuffer[i],
						FileIndex = currentFileIndex,
						IsUtf8 = isUtf8
					};
					_ = strings.AddOrUpdate(text, nEntry, (key, oldValue) => nEntry);
					if (!string.IsNullOrEmpty(Language)) {
						break;
					}
				} else {
					fs.Seek(position, SeekOrigin.Begin);
				}
			}
		}

		/// <summary>
		/// Consumes one byte, then reads numberOfAttrs word ids and stores the offset of each word
		/// in buffer.
		/// </summary>
		private void ReadAttr(BinaryReader binaryReader, byte[] data, ref int readPos, int[] offsets, int structure, int[] buffer, int numberOfAttrs, int numberOfWords) {
			readPos++;
			_ = binaryReader.Read(data, 0, 1);
			for (var i = 0; i < numberOfAttrs; i++) {
				var id = ReadId(binaryReader, ref readPos, structure, numberOfWords);
				buffer[i] = offsets[id];
			}
		}

		/// <summary>
		/// Reads decimal digits up to a non-digit, which is also consumed and counted in readPos.
		/// For "17 " the result is 17 and readPos advances by 3; ids above numberOfWords become 0.
		/// </summary>
		private int ReadId(BinaryReader binaryReader, ref int readPos, int structure, int numberOfWords) {
			var data = new byte[1];
			var result = 0;
			readPos++;
			_ = binaryReader.Read(data, 0, 1);
			var chr = (char) data[0];
			while (chr >= '0' && chr <= '9') {
				result = (result * 10) + (chr - '0');
				readPos++;
				_ = binaryReader.Read(data, 0, 1);
				chr = (char) data[0];
			}

			if (result < 0 || result > numberOfWords) {
				result = 0;
			}

			return result;
		}

		private void SkipString(BinaryReader binaryReader) {
			while (binaryReader.ReadByte() != 0) {
			}
		}

		/// <summary>
		/// Collects bytes up to a NUL, which is consumed but not decoded, and decodes them with
		/// Encoding. A null Encoding is replaced by Encoding.Default for this read and later ones;
		/// ReadByte throws EndOfStreamException when no NUL remains.
		/// </summary>
		private string ReadString(BinaryReader binaryReader, List<byte> bytesBuffer) {
			var length = 0;
			var current = binaryReader.ReadByte();
			bytesBuffer.Clear();
			while (current != 0) {
				length++;
				bytesBuffer.Add(current);
				current = binaryReader.ReadByte();
			}

			if (Encoding == null) {
				Encoding = Encoding.Default;
			}

			return Encoding.GetString(bytesBuffer.ToArray(), 0, length);
		}

		/// <summary>
		/// Same as ReadString but always decodes as UTF-8, whatever Encoding is.
		/// </summary>
		private string ReadStringUTF8(BinaryReader binaryReader, List<byte> bytesBuffer) {
			var length = 0;
			var current = binaryReader.ReadByte();
			bytesBuffer.Clear();
			while (current != 0) {
				length++;
				bytesBuffer.Add(current);
				current = binaryReader.ReadByte();
			}

			return Encoding.UTF8.GetString(bytesBuffer.ToArray(), 0, length);
		}

		#region XmlMessages
		/// <summary>
		/// Reads strings from given XML file.
		/// </summary>
		/// <param name="filename">XML file to read</param>
		public void MsgReadXML(string filename) {
			// Loads a table whose rows are names and whose columns are languages, storing each
			// non-empty cell in _ailLanguages.
			var canLoad = false;
			var tempTable = new DataTable();
			var tempSet = new DataSet("TmpStrings");
			tempTable.CaseSensitive = true;
			tempSet.CaseSensitive = true;
			// DTD processing is prohibited and no resolver is set, for both the schema read and
			// the data read.
			var xmlSettings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
			try {
				using (var schemaReader = XmlReader.Create(filename, xmlSettings)) {
					tempSet.ReadXmlSchema(schemaReader);
				}
				var readingStart = 0;
				// A file is loaded only when its first table has more than one column and one of
				// them is StrName.
				var dataGridColumnCount = tempSet.Tables[0].Columns.Count;
				if (dataGridColumnCount > 1) {
					var tempString = tempSet.Tables[0].Columns[0].ColumnName;
					// If StrName is not first, a readingStart of -1 shifts the reads back one
					// column, so the other columns are copied in order with StrName placed first.
					// Schema columns ENGLISH, StrName, GERMAN give StrName, ENGLISH, GERMAN.
					if (tempString != "StrName") {
						readingStart = -1;
					} else {
						canLoad = true;
					}

					var tempColumn = tempTable.Columns.Add("StrName", typeof(string));
					tempTable.PrimaryKey = new DataColumn[] { tempColumn };
					for (var tempLoop1 = 1; tempLoop1 < dataGridColumnCount; tempLoop1++) {
						tempString = tempSet.Tables[0].Columns[tempLoop1 + readingStart].ColumnName;
						if (tempString == "StrName") {
							canLoad = true;
							readingStart = 0;
							tempString = tempSet.Tables[0].Columns[tempLoop1 + readingStart].ColumnName;
						}

						_ = tempTable.Columns.Add(tempString, typeof(string));
					}
				}

				if (canLoad) {
					tempTable.TableName = "MsgLibStrings";
					using (var dataReader = XmlReader.Create(filename, xmlSettings)) {
						_ = tempTable.ReadXml(dataReader);
					}
					// Column 0 is StrName after the reordering above, so tempLine[0] is the name
					// and each later column name is a language.
					foreach (DataRow tempLine in tempTable.Rows) {
						for (var tempLoop1 = 1; tempLoop1 < dataGridColumnCount; tempLoop1++) {
							var languageKey = tempTable.Columns[tempLoop1].ColumnName;
							var resourceKey = tempLine[0].ToString();
							var resourceString = tempLine[tempLoop1].ToString();
							if (!string.IsNullOrEmpty(resourceString)) {
								if (_languages.TryGetValue(languageKey, out var removeVal)) {
									_ = removeVal.TryRemove(languageKey, out var val);
								}

								// Existing text for the same name and language is overwritten,
								// including strings cached from AID files.
								_ = _ailLanguages.GetOrAdd(languageKey, key => new ConcurrentDictionary<string, string>()).AddOrUpdate(resourceKey, resourceString, (key, oldValue) => resourceString);
							}
						}
					}
				}
			} catch (Exception ex) {
				MessageReceived?.Invoke(this, ex.ToString());
			}
		}
		#endregion
	}
}
