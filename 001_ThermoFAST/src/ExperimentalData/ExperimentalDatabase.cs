/*
 * Copies a serialized SQLite database from a stream into an in-memory connection, then rebuilds
 * JSON-shaped object trees from its tables. Open serves either the index or one dataset document
 * as a UTF-8 JSON stream, keyed by the same resource path that Summary writes out. FindIds turns a
 * query into SQL predicates with positional parameters, and the Read methods give typed views by
 * sending the same dictionaries through System.Text.Json. Every database call goes through one
 * lock, and Node keeps a per-instance cache of metadata trees that lives for the life of the
 * object.
 */
using Microsoft.Win32.SafeHandles;
using System;
using System.Collections.Generic;  using System.Globalization;  using System.IO;  using System.Linq;  using System.Runtime.InteropServices;  using System.Text;  using System.Text.Json;  using System.Text.RegularExpressions;
namespace ThermoFAST.ExperimentalData {
    /// <summary>
    /// Owns one native connection for its whole lifetime; callers must dispose it to close the
    /// connection and release the deserialized buffer.
    /// </summary>
    internal sealed class ExperimentalDatabase: IDisposable {
        /// <summary>
        /// Wrapped in a SafeHandle, so the connection closes once even if construction fails
        /// partway.
        /// </summary>
        readonly DatabaseHandle database;

        /// <summary>
        /// The one lock for all database work; Monitor locks are reentrant, so Node and Open can
        /// call Query while already holding it.
        /// </summary>
        readonly object gate = new object();

        /// <summary>
        /// Caches built metadata trees by node id; entries are shared, so callers that add keys
        /// must copy first, as ObjectNode does.
        /// </summary>
        readonly Dictionary<long, object> metadata = new Dictionary<long, object>();

#if NET
        /// <summary>
        /// Outside Windows the same SQLite C API comes from the system library, so the Windows
        /// library name is pointed at it before the first native call.
        /// </summary>
        static ExperimentalDatabase() {
            if (OperatingSystem.IsLinux()) NativeLibrary.SetDllImportResolver(typeof(ExperimentalDatabase).Assembly, (name, assembly, path) => name == "winsqlite3.dll" ? NativeLibrary.Load("libsqlite3.so.0") : IntPtr.Zero);
        }
#endif

        /// <summary>
        /// A null stream means the embedded resource was not found, and the message names the
        /// prebuild step that produces it.
        /// </summary>
        internal ExperimentalDatabase(Stream source) {
            if (source == null) throw new InvalidOperationException("The experimental database is missing. Run python build/run_prebuild.py --nodocs, then rebuild ThermoFAST-Library.");

            byte[] bytes; using (source) using (var m = new MemoryStream()) { source.CopyTo(m); bytes = m.ToArray(); }
            // Opens an empty in-memory database in serialized threading mode; the deserialize step
            // below then replaces its main schema with the copied bytes.
            var result = Native.sqlite3_open_v2(Utf8(":memory:"), out var handle, Native.SQLITE_OPEN_READWRITE | Native.SQLITE_OPEN_CREATE | Native.SQLITE_OPEN_FULLMUTEX, IntPtr.Zero);
            // The handle is wrapped before the result is checked, so a handle returned with a
            // failed open is still closed by the catch.
            database = new DatabaseHandle(handle); var buffer = IntPtr.Zero;
            try {
                Check(result);
                // The buffer must come from SQLite's allocator because FREEONCLOSE hands it to
                // SQLite to free; capacity is 32 bytes more than the data size.
                buffer = Native.sqlite3_malloc64((ulong)bytes.Length + 32UL);
                if (buffer == IntPtr.Zero) throw new OutOfMemoryException("Cannot allocate the experimental database.");
                Marshal.Copy(bytes, 0, buffer, bytes.Length);
                result = Native.sqlite3_deserialize(database, IntPtr.Zero, buffer, bytes.Length, bytes.Length + 32L, Native.SQLITE_DESERIALIZE_FREEONCLOSE | Native.SQLITE_DESERIALIZE_READONLY);
                // Ownership has passed to SQLite at this point, so the local pointer is cleared
                // before Check; otherwise a failure here would free the buffer in the catch as
                // well as in SQLite.
                buffer = IntPtr.Zero; Check(result);
                if (Scalar("PRAGMA user_version", null) != "2") throw new FormatException("Unsupported experimental database version. Regenerate it with prebuild.");
            } catch { if (buffer != IntPtr.Zero) Native.sqlite3_free(buffer); database.Dispose(); throw; }
        }

        /// <summary>
        /// Returns null for a name that matches no dataset; any other failure throws.
        /// </summary>
        internal Stream Open(string name) {
            lock (gate) {
                object result;
                if (name == "index.json") result = ReadIndex();
                else {
                    // Rebuilds each dataset's resource path in SQL; for example reference key R1
                    // with dataset key D2 matches only "datasets/R1-D2.json", the same form
                    // Summary publishes.
                    var rows = Query("SELECT d.id FROM datasets d JOIN processing_outcomes o ON o.id=d.id WHERE 'datasets/' || o.reference_key || '-' || o.dataset_key || '.json'=?1", name);
                    if (rows.Count == 0) return null;
                    result = ReadPayload(Convert.ToInt64(rows[0]["id"]));
                }
                // The whole document is built and serialized inside the lock, and the returned
                // stream is not writable.
                return new MemoryStream(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(result)), false);
            }
        }

        /// <summary>
        /// Used only by the constructor; it reads the first column of the first row as text and
        /// returns null when the statement gives no row.
        /// </summary>
        string Scalar(string sql, string parameter) {
            Check(Native.sqlite3_prepare_v2(database, Utf8(sql), -1, out var statement, IntPtr.Zero));
            try {
                // The length excludes the trailing NUL added by Utf8, and a destructor of -1
                // (SQLITE_TRANSIENT) makes SQLite copy the bytes before the managed array can
                // move.
                if (parameter != null) { var value = Utf8(parameter); Check(Native.sqlite3_bind_text(statement, 1, value, value.Length - 1, new IntPtr(-1))); }
                var step = Native.sqlite3_step(statement);
                if (step == Native.SQLITE_DONE) return null;
                if (step != Native.SQLITE_ROW) Check(step);
                var length = Native.sqlite3_column_bytes(statement, 0); var bytes = new byte[length];
                if (length != 0) Marshal.Copy(Native.sqlite3_column_text(statement, 0), bytes, 0, length);
                return Encoding.UTF8.GetString(bytes);
            } finally { Native.sqlite3_finalize(statement); }
        }

        /// <summary>
        /// Turns any non-OK code into InvalidDataException and includes SQLite's UTF-16 error text
        /// for the connection.
        /// </summary>
        void Check(int result) { if (result != Native.SQLITE_OK) throw new InvalidDataException($"Cannot read the experimental database: {Marshal.PtrToStringUni(Native.sqlite3_errmsg16(database))} (SQLite {result})."); }

        /// <summary>
        /// Appends the NUL terminator that the native API expects; bind calls pass Length - 1 so
        /// the terminator is not stored.
        /// </summary>
        static byte[] Utf8(string value) => Encoding.UTF8.GetBytes(value + "\0");

        /// <summary>
        /// Taking the lock means the connection is never closed while another thread is inside a
        /// query.
        /// </summary>
        public void Dispose() { lock (gate) database.Dispose(); }

        /// <summary>
        /// Returns every row as an ordinal-keyed dictionary of column name to value; parameters
        /// bind to ?1, ?2 and so on in array order.
        /// </summary>
        internal List<Dictionary<string, object>> Query(string sql, params object[] parameters) {
            lock (gate) {
                Check(Native.sqlite3_prepare_v2(database, Utf8(sql), -1, out var statement, IntPtr.Zero));
                try {
                    // int and long bind as 64-bit integers, and every other parameter is cast to
                    // string, so another type throws InvalidCastException and a null string binds
                    // as empty text rather than SQL NULL.
                    for (var i = 0; i < parameters.Length; i++) if (parameters[i] is long || parameters[i] is int) Check(Native.sqlite3_bind_int64(statement, i + 1, Convert.ToInt64(parameters[i])));
                    else { var bytes = Utf8((string)parameters[i]); Check(Native.sqlite3_bind_text(statement, i + 1, bytes, bytes.Length - 1, new IntPtr(-1))); }
                    var result = new List<Dictionary<string, object>>(); int step;
                    while ((step = Native.sqlite3_step(statement)) == Native.SQLITE_ROW) {
                        var record = new Dictionary<string, object>(StringComparer.Ordinal);
                        for (var i = 0; i < Native.sqlite3_column_count(statement); i++) {
                            // Column names come from the statement, so aliases and qualified
                            // wildcards decide the dictionary keys.
                            var name = Marshal.PtrToStringAnsi(Native.sqlite3_column_name(statement, i)); var type = Native.sqlite3_column_type(statement, i); object value = null;
                            // Maps INTEGER to long, FLOAT to double, TEXT to string and NULL to
                            // null; a BLOB column throws.
                            if (type == Native.SQLITE_INTEGER) value = Native.sqlite3_column_int64(statement, i);
                            else if (type == Native.SQLITE_FLOAT) value = Native.sqlite3_column_double(statement, i);
                            else if (type == Native.SQLITE_TEXT) { var bytes = new byte[Native.sqlite3_column_bytes(statement, i)]; if (bytes.Length != 0) Marshal.Copy(Native.sqlite3_column_text(statement, i), bytes, 0, bytes.Length); value = Encoding.UTF8.GetString(bytes); }
                            else if (type != Native.SQLITE_NULL) throw new InvalidDataException("Unexpected experimental SQL value type.");
                            // A repeated column name keeps the later value, so in joins such as
                            // o.*, p.* the right-hand table's same-named column wins.
                            record[name] = value;
                        }
                        result.Add(record);
                    }
                    // The loop stops on the first non-ROW code, so an error in the middle of the
                    // results throws here instead of returning a partial list.
                    if (step != Native.SQLITE_DONE) Check(step);
                    return result;
                } finally { Native.sqlite3_finalize(statement); }
            }
        }

        /// <summary>
        /// Rebuilds a stored JSON value from metadata_nodes and metadata_members, recursing through
        /// child ids in ordinal order.
        /// </summary>
        object Node(object identifier) {
            lock (gate) {
                var id = Convert.ToInt64(identifier);
                if (metadata.TryGetValue(id, out var cached)) return cached;
                // Single throws if the id is missing or duplicated.
                var node = Query("SELECT * FROM metadata_nodes WHERE id=?1", id).Single();
                object result; switch ((string)node["kind"]) {
                    // Member names become ordinal dictionary keys, so two members with the same
                    // name make ToDictionary throw.
                    case "object": result = Query("SELECT name, child_id FROM metadata_members WHERE parent_id=?1 ORDER BY ordinal", id).ToDictionary(m => (string)m["name"], m => Node(m["child_id"]), StringComparer.Ordinal); break;
                    case "array": result = Query("SELECT child_id FROM metadata_members WHERE parent_id=?1 ORDER BY ordinal", id).Select(m => Node(m["child_id"])).ToArray(); break;
                    // Integers, reals and booleans all come from number_value, and a boolean is
                    // true for any nonzero value.
                    case "text": result = node["text_value"]; break; case "integer": result = Convert.ToInt64(node["number_value"]); break; case "real": result = Convert.ToDouble(node["number_value"], CultureInfo.InvariantCulture); break; case "boolean": result = Convert.ToInt64(node["number_value"]) != 0; break; case "null": result = null; break; default: throw new InvalidDataException("Unknown experimental metadata kind.");
                }
                // The id is cached only after all its children are built, so a failure part way
                // through caches nothing for it.
                metadata.Add(id, result); return result;
            }
        }

        /// <summary>
        /// Makes a shallow copy so callers can add keys without changing the cached tree; nested
        /// values are still shared.
        /// </summary>
        Dictionary<string, object> ObjectNode(object id) => new Dictionary<string, object>((Dictionary<string, object>)Node(id), StringComparer.Ordinal);

        /// <summary>
        /// Merges the stored detail tree with the row's status, input_rows and output_rows, and
        /// sets dataset_id from dataset_key; it also works for outcomes that have no datasets row.
        /// </summary>
        Dictionary<string, object> ReadOutcome(long id) {
            var o = Query("SELECT * FROM processing_outcomes WHERE id=?1", id).Single(); var details = ObjectNode(o["details_id"]); details["dataset_id"] = o["dataset_key"];
            foreach (var field in new[] { "status", "input_rows", "output_rows" }) details[field] = o[field];
            return new Dictionary<string, object> { ["reference_key"] = o["reference_key"], ["report_file"] = o["report_file"], ["outcome"] = details };
        }

        /// <summary>
        /// Each column row brings its definition's detail node and the flags that tell measured
        /// values apart from identifier and uncertainty columns.
        /// </summary>
        List<Dictionary<string, object>> Columns(long id) => Query("SELECT c.*, d.details_id, d.is_identifier, d.is_uncertainty FROM dataset_columns c JOIN column_definitions d ON d.id=c.definition_id WHERE dataset_id=?1 ORDER BY ordinal", id);

        object[] Components(long id) => Query("SELECT c.name FROM dataset_components d JOIN components c ON c.id=d.component_id WHERE dataset_id=?1 ORDER BY ordinal", id).Select(r => r["name"]).ToArray();

        object[] Phases(long id) => Query("SELECT details_id FROM dataset_phases WHERE dataset_id=?1 ORDER BY ordinal", id).Select(r => Node(r["details_id"])).ToArray();

        /// <summary>
        /// The internal id is removed so only publication fields reach the output.
        /// </summary>
        Dictionary<string, object> Publication(object id) { var result = Query("SELECT * FROM publications WHERE id=?1", id).Single(); result.Remove("id"); return result; }

        /// <summary>
        /// Builds one index entry: keys, status fields, publication, components, phases, the
        /// resource path Open accepts, and value ranges.
        /// </summary>
        Dictionary<string, object> Summary(long id) {
            var row = Query("SELECT d.*, o.reference_key, o.dataset_key FROM datasets d JOIN processing_outcomes o ON o.id=d.id WHERE d.id=?1", id).Single();
            var result = new Dictionary<string, object>(); foreach (var field in new[] { "reference_key", "type", "row_count", "phase", "boundary", "verification_status", "data_status" }) result[field] = row[field];
            result["dataset_id"] = row["dataset_key"]; result["table"] = row["table_label"]; result["review_required"] = Convert.ToInt64(row["review_required"]) != 0;
            result["publication"] = Publication(row["publication_id"]); result["components"] = Components(id); result["phases"] = Phases(id);
            result["resource"] = "datasets/" + row["reference_key"] + "-" + row["dataset_key"] + ".json";
            // Ranges cover only measured columns; identifier and uncertainty columns are left out.
            result["ranges"] = Columns(id).Where(c => Convert.ToInt64(c["is_identifier"]) == 0 && Convert.ToInt64(c["is_uncertainty"]) == 0).Select(c => new Dictionary<string, object> { ["column"] = Node(c["details_id"]), ["minimum"] = c["minimum"], ["maximum"] = c["maximum"], ["available_rows"] = c["available_rows"] }).ToArray();
            return result;
        }

        /// <summary>
        /// Builds the full dataset document: source and report files, publication, the reference
        /// document with its dataset, and the processing outcome.
        /// </summary>
        Dictionary<string, object> ReadPayload(long id) {
            var row = Query("SELECT * FROM datasets WHERE id=?1", id).Single();
            var outcome = ReadOutcome(id);
            var outcomeRecord = (Dictionary<string, object>)outcome["outcome"];
            var columns = Columns(id);
            var type = (string)row["type"];
            // The type is spliced into a table name below, so only lowercase identifiers such as
            // vle_data reach the SQL text.
            if (!Regex.IsMatch(type, "^[a-z][a-z0-9_]*$")) throw new InvalidDataException("Invalid experimental profile.");
            // Composition and auxiliary cells are stored apart from the typed observation table
            // and keyed by (row ordinal, column ordinal); a duplicate key makes Add throw.
            var extra = new Dictionary<Tuple<long, long>, object>();
            foreach (var table in new[] { "composition_values", "auxiliary_values" })
                foreach (var record in Query($"SELECT * FROM {table} WHERE dataset_id=?1", id))
                    extra.Add(Tuple.Create(Convert.ToInt64(record["row_ordinal"]), Convert.ToInt64(record["column_ordinal"])), record["value"]);
            // Emits one array per observation row, with one value per column in column ordinal
            // order.
            var data = Query($"SELECT o.*, p.* FROM observation_rows o JOIN observations_{type} p USING(dataset_id, ordinal) WHERE dataset_id=?1 ORDER BY ordinal", id).Select(record => columns.Select(column => {
                var storage = (string)column["storage"];
                // For other columns, storage names a field of the joined row; a name the row lacks
                // throws KeyNotFoundException.
                if (storage != "composition" && storage != "auxiliary") return record[storage];
                // A composition or auxiliary cell with no stored value comes out as null.
                extra.TryGetValue(Tuple.Create(Convert.ToInt64(record["ordinal"]), Convert.ToInt64(column["ordinal"])), out var value); return value;
            }).ToArray()).ToArray();
            // The dataset id written here is the dataset key from the outcome, not the internal
            // row id.
            var dataset = ObjectNode(row["details_id"]); dataset["id"] = outcomeRecord["dataset_id"]; dataset["type"] = type; dataset["source"] = Node(row["source_id"]); dataset["components"] = Components(id); dataset["columns"] = columns.Select(c => Node(c["details_id"])).ToArray(); dataset["data"] = data;
            // The phases key appears only when the dataset has at least one phase.
            var phases = Phases(id); if (phases.Length != 0) dataset["phases"] = phases;
            var document = ObjectNode(row["document_id"]); document["reference"] = Node(row["reference_id"]); document["dataset"] = dataset;
            return new Dictionary<string, object> { ["format_version"] = 1, ["source_file"] = row["source_file"], ["report_file"] = outcome["report_file"], ["publication"] = Publication(row["publication_id"]), ["document"] = document, ["outcome"] = outcomeRecord };
        }

        /// <summary>
        /// Lists every dataset that joins to an outcome and a publication, in key order, and every
        /// outcome in id order, including outcomes that have no datasets row.
        /// </summary>
        object ReadIndex() => new Dictionary<string, object> { ["format_version"] = 1, ["datasets"] = FindIds(null).Select(Summary).ToArray(), ["processing_outcomes"] = Query("SELECT id FROM processing_outcomes ORDER BY id").Select(r => ReadOutcome(Convert.ToInt64(r["id"]))).ToArray() };

        /// <summary>
        /// Serializes the dictionary tree and parses it again so typed constructors read a
        /// JsonElement; the callback runs before the document is disposed.
        /// </summary>
        static T Parse<T>(object value, Func<JsonElement, T> read) { using (var document = JsonDocument.Parse(JsonSerializer.Serialize(value))) return read(document.RootElement); }

        internal DatasetProcessingOutcome Outcome(long id) => Parse(ReadOutcome(id), j => new DatasetProcessingOutcome(ExperimentalJson.String(j, "reference_key"), ExperimentalJson.String(j, "report_file"), j.GetProperty("outcome")));

        internal DatasetSummary ReadSummary(long id) => Parse(Summary(id), j => new DatasetSummary(j, Outcome(id)));

        /// <summary>
        /// The callback reruns the whole payload query each time it is called and serializes only
        /// the document part.
        /// </summary>
        internal ExperimentalDataset ReadDataset(long id) => Parse(ReadPayload(id), j => new ExperimentalDataset(j, () => JsonSerializer.Serialize(ReadPayload(id)["document"])));

        /// <summary>
        /// With requireTable the outcome must also have a datasets row; without it, any processed
        /// outcome matches; no match throws KeyNotFoundException.
        /// </summary>
        internal long Lookup(DatasetId id, bool requireTable) {
            var rows = Query("SELECT o.id FROM processing_outcomes o " + (requireTable ? "JOIN datasets d ON d.id=o.id " : "") + "WHERE o.reference_key=?1 AND o.dataset_key=?2", id.ReferenceKey, id.DatasetKey);
            if (rows.Count == 0) throw new KeyNotFoundException("No experimental dataset: " + id);
            return Convert.ToInt64(rows[0]["id"]);
        }

        internal IReadOnlyList<DatasetProcessingOutcome> ReadOutcomes() => Array.AsReadOnly(Query("SELECT id FROM processing_outcomes ORDER BY id").Select(r => Outcome(Convert.ToInt64(r["id"]))).ToArray());

        internal long[] FindIds(DatasetQuery query) {
            // bind appends a value and returns its placeholder, so the first bound value is ?1 and
            // the third is ?3.
            var values = new List<object>(); var predicates = new List<string>(); Func<object, string> bind = value => { values.Add(value); return "?" + values.Count; };
            if (query != null) {
                // Splits the type's text into snake case, so LiquidDensity becomes liquid_density
                // to match datasets.type.
                // A member with another name of the same number may print as either name, so the
                // stored name is the one the catalogue reads back as this type.
                if (query.Type != null) { var type = System.Enum.GetNames(typeof(ExperimentalDatasetType)).Select(name => Regex.Replace(name, "([a-z0-9])([A-Z])", "$1_$2").ToLowerInvariant()).First(name => ExperimentalJson.IsDatasetType(name, query.Type.Value)); predicates.Add("d.type=" + bind(type)); }
                // One placeholder is used twice, so a key matches either the outcome's reference
                // key or the publication key.
                if (query.ReferenceKey != null) { var reference = bind(query.ReferenceKey); predicates.Add("(o.reference_key=" + reference + " OR p.key=" + reference + ")"); }
                foreach (var t in new[] { Tuple.Create("d.verification_status", query.VerificationStatus), Tuple.Create("o.status", query.ConversionStatus), Tuple.Create("d.boundary", query.Boundary) }) if (t.Item2 != null) predicates.Add(t.Item1 + "=" + bind(t.Item2));
                // The nullable flag binds as 1 or 0 to match the stored integer column.
                if (query.ReviewRequired != null) predicates.Add("d.review_required=" + bind(query.ReviewRequired != false ? 1 : 0));
                // Matches the dataset's main phase or any of its listed phases.
                if (query.PhaseKind != null) { var kind = bind(query.PhaseKind); predicates.Add("(d.phase=" + kind + " OR EXISTS(SELECT 1 FROM dataset_phases f WHERE f.dataset_id=d.id AND f.kind=" + kind + "))"); }
                // Only measured columns count; a quantity that appears only in an identifier or
                // uncertainty column does not match.
                if (query.Quantity != null) { var quantity = bind(query.Quantity); predicates.Add("EXISTS(SELECT 1 FROM dataset_columns c JOIN column_definitions f ON f.id=c.definition_id WHERE c.dataset_id=d.id AND f.quantity=" + quantity + " AND f.is_identifier=0 AND f.is_uncertainty=0)"); }
                if (query.Components != null) {
                    // Names are deduplicated without regard to case, so Water and water count as
                    // one term, and a blank name throws.
                    var terms = new HashSet<string>(query.Components, StringComparer.OrdinalIgnoreCase); if (terms.Any(String.IsNullOrWhiteSpace)) throw new ArgumentException("Component names must not be empty.", nameof(query));
                    // Each distinct name adds its own EXISTS clause, so every name must be
                    // present.
                    foreach (var term in terms) predicates.Add("EXISTS(SELECT 1 FROM dataset_components dc JOIN components c ON c.id=dc.component_id WHERE dc.dataset_id=d.id AND c.name=" + bind(term) + " COLLATE NOCASE)");
                    // Exact also requires the component count to equal the distinct term count;
                    // for terms Water and Ethanol, a dataset with exactly those two components
                    // passes and one with a third does not.
                    if (query.ComponentMatch == ComponentMatch.ExactSystem) predicates.Add("(SELECT COUNT(*) FROM dataset_components dc WHERE dc.dataset_id=d.id)=" + bind(terms.Count));
                }
            }
            var sql = "SELECT d.id FROM datasets d JOIN processing_outcomes o ON o.id=d.id JOIN publications p ON p.id=d.publication_id";
            // With no predicates, for example a null query, every joined dataset is returned.
            if (predicates.Count != 0) sql += " WHERE " + String.Join(" AND ", predicates);
            return Query(sql + " ORDER BY o.reference_key, o.dataset_key", values.ToArray()).Select(r => Convert.ToInt64(r["id"])).ToArray();
        }

        /// <summary>
        /// Zero counts as invalid, so a handle never opened is not released.
        /// </summary>
        sealed class DatabaseHandle : SafeHandleZeroOrMinusOneIsInvalid {
            internal DatabaseHandle(IntPtr handle): base(true) => SetHandle(handle);

            /// <summary>
            /// close_v2 closes the connection, waiting until any open statements are finalized, and
            /// reports success only for SQLITE_OK.
            /// </summary>
            protected override bool ReleaseHandle() => Native.sqlite3_close_v2(handle) == 0;
        }

        /// <summary>
        /// P/Invoke declarations and result, type, open and deserialize constants from the SQLite C
        /// API.
        /// </summary>
        static class Native {
            /// <summary>
            /// The SQLite build that ships with Windows, loaded by DLL name.
            /// </summary>
            const string Library = "winsqlite3.dll";

            internal const int SQLITE_OK = 0;
            internal const int SQLITE_ROW = 100;
            internal const int SQLITE_DONE = 101;
            internal const int SQLITE_INTEGER = 1;
            internal const int SQLITE_FLOAT = 2;
            internal const int SQLITE_TEXT = 3;
            internal const int SQLITE_NULL = 5;
            internal const int SQLITE_OPEN_READWRITE = 0x2;
            internal const int SQLITE_OPEN_CREATE = 0x4;
            internal const int SQLITE_OPEN_FULLMUTEX = 0x10000;
            /// <summary>
            /// FREEONCLOSE makes SQLite free the deserialized buffer when the connection closes.
            /// </summary>
            internal const uint SQLITE_DESERIALIZE_FREEONCLOSE = 1;
            /// <summary>
            /// READONLY makes the deserialized database reject writes.
            /// </summary>
            internal const uint SQLITE_DESERIALIZE_READONLY = 4;

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern int sqlite3_open_v2(byte[] filename, out IntPtr database, int flags, IntPtr vfs);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern int sqlite3_close_v2(IntPtr database);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern IntPtr sqlite3_malloc64(ulong size);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern void sqlite3_free(IntPtr buffer);

            /// <summary>
            /// A null schema pointer targets the main database; passing the SafeHandle keeps the
            /// connection alive for the whole call.
            /// </summary>
            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern int sqlite3_deserialize(DatabaseHandle database, IntPtr schema, IntPtr buffer, long size, long capacity, uint flags);

            /// <summary>
            /// A length of -1 makes SQLite read the SQL up to its NUL terminator.
            /// </summary>
            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern int sqlite3_prepare_v2(DatabaseHandle database, byte[] sql, int length, out IntPtr statement, IntPtr tail);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern int sqlite3_bind_text(IntPtr statement, int index, byte[] value, int length, IntPtr destructor);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern int sqlite3_step(IntPtr statement);

            /// <summary>
            /// The returned pointer is owned by SQLite and valid only until the next step or
            /// finalize, so callers copy the bytes at once.
            /// </summary>
            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern IntPtr sqlite3_column_text(IntPtr statement, int column);

            /// <summary>
            /// Returns a byte count without the terminator; Query and Scalar use it to size the
            /// managed copy.
            /// </summary>
            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern int sqlite3_column_bytes(IntPtr statement, int column);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern int sqlite3_column_count(IntPtr statement);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern IntPtr sqlite3_column_name(IntPtr statement, int column);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern int sqlite3_column_type(IntPtr statement, int column);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern long sqlite3_column_int64(IntPtr statement, int column);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern double sqlite3_column_double(IntPtr statement, int column);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern int sqlite3_bind_int64(IntPtr statement, int index, long value);

            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern int sqlite3_finalize(IntPtr statement);

            /// <summary>
            /// Returns UTF-16 text owned by SQLite, which Check copies straight into a managed
            /// string.
            /// </summary>
            [DllImport(Library, CallingConvention=CallingConvention.Cdecl)]
            internal static extern IntPtr sqlite3_errmsg16(DatabaseHandle database);
        }
    }
}
