/*
 * Reads an engineering case's text files (component properties, a solid-phase CSV table and
 * pairwise interaction parameters) into a CustomComponentSet, then reads one or more composition
 * files into mixtures built from that set. For a folder, TryImportComponentSet must succeed first,
 * because TryImportMixture requires the calculator's current set to be a CustomComponentSet. On
 * that route, failures are queued on calculator.Messages and reported by a false return.
 * ReadCaseDocuments takes the same files from an in-memory map keyed by relative name, throws
 * FormatException instead, and returns each mixture as JSON. Both routes share the parsers:
 * ParseEosProp and ParseFrostDb feed BuildComponentSet, TryParseEosKij fills the interaction
 * tables, and ParseFrostIn feeds PrepareStream.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ThermoFAST.Bip;
using ThermoFAST.Message;
using ThermoFAST.Mixture;
using ThermoFAST.PureFluid;
using System.Text.Json;
using System.Text;
using System.ComponentModel;

namespace ThermoFAST
{
    public static class COPUtilities
    {
        /// <summary>
        /// Single composition file used when there is no Streams subfolder (folder route) or no
        /// matching stream entries (map route); its mixture takes the component set's name.
        /// </summary>
        static string frostin_file = "Frostin.txt";
        static string eosprop_file = "eosprop_in.txt";
        static string eoskij_file = "eoskij_in.txt";
        static string frostdb_file = "FrostDB.csv";
        /// <summary>
        /// In the in-memory map this folder appears as a prefix followed by '/', so map entries
        /// must use forward slashes.
        /// </summary>
        static string streams_folder_name = "Streams";
        /// <summary>
        /// Stripped from stream file names to form mixture names, e.g. Frostin_Feed.txt gives Feed.
        /// </summary>
        static string stream_file_prefix = "Frostin_";
        static string stream_file_pattern = "Frostin_*.txt";

        /// <summary>
        /// Runs the two imports in order, and the mixture step only runs if the set was saved and
        /// made current. A failed mixture import leaves the new set added and selected.
        /// </summary>
        public static bool TryImportCase(TFCalculator calculator, string folder)
        {
            if (!TryImportComponentSet(calculator, folder))
                return false;

            return TryImportMixture(calculator, folder);
        }

        /// <summary>
        /// Checks the folder and the three required files, queuing one message for each kind of
        /// failure, then parses, saves the set under the custom sets directory and makes it
        /// current. It reports every failure by returning false, never by throwing. The
        /// calculator's sets change only after the file is in place.
        /// </summary>
        public static bool TryImportComponentSet(TFCalculator calculator, string folder)
        {
            if (string.IsNullOrWhiteSpace(folder))
            {
                calculator.Messages.Enqueue(new FolderNotSpecified());
                return false;
            }
            if (!Directory.Exists(folder))
            {
                calculator.Messages.Enqueue(new FolderNotFound(folder));
                return false;
            }

            var eosprop_path = Path.Combine(folder, eosprop_file);
            var eoskij_path = Path.Combine(folder, eoskij_file);
            var frostdb_path = Path.Combine(folder, frostdb_file);

            // All three files are checked before any parsing, so a single message names every
            // missing file at once.
            var missing = new List<string>();
            if (!File.Exists(eosprop_path)) missing.Add(eosprop_file);
            if (!File.Exists(eoskij_path)) missing.Add(eoskij_file);
            if (!File.Exists(frostdb_path)) missing.Add(frostdb_file);
            if (missing.Count > 0)
            {
                calculator.Messages.Enqueue(new CopCaseFilesMissing(missing));
                return false;
            }

            try
            {
                // The set is named after the folder's last path segment, passed through
                // ComponentSets.GetUniqueName.
                var componentSetName = calculator.ComponentSets.GetUniqueName(new DirectoryInfo(folder).Name);
                CustomComponentSet componentSet;
                // The FrostDB reader is only needed while the set is built, so it is disposed
                // before the interaction file is read.
                using (StreamReader frostDbReader = OpenSharedRead(frostdb_path))
                    componentSet = BuildComponentSet(calculator, componentSetName, ReadAllLinesShared(eosprop_path), frostDbReader);

                // An asymmetric pair has already queued its own message inside TryParseEosKij, so
                // this returns without adding another.
                if (!TryParseEosKij(calculator, eoskij_path, ReadAllLinesShared(eoskij_path), componentSet))
                    return false;

                var componentSetPath = GetCustomComponentSetFilePath(componentSetName);
                // The set is saved to a GUID-named temporary file beside the target and then moved
                // or swapped in, so the target is only replaced by a fully written file.
                // File.Replace needs an existing target, hence the two branches.
                var temporaryComponentSetPath = componentSetPath + "." + Guid.NewGuid().ToString("N") + ".tmp";

                try
                {
                    componentSet.Save(temporaryComponentSetPath);

                    if (File.Exists(componentSetPath))
                        File.Replace(temporaryComponentSetPath, componentSetPath, null);
                    else
                        File.Move(temporaryComponentSetPath, componentSetPath);
                }
                finally
                {
                    // This also runs on success, but by then the move or replace has consumed the
                    // temporary file. It only removes a leftover after a failed save or swap.
                    if (File.Exists(temporaryComponentSetPath))
                        File.Delete(temporaryComponentSetPath);
                }

                // Registration and selection happen only after the file swap, so an exception
                // while saving leaves the calculator's sets unchanged.
                calculator.ComponentSets.Add(componentSet);
                calculator.ComponentSet = componentSet;
                return true;
            }
            catch (Exception exc)
            {
                // Any parse, index, lookup or I/O exception, including ones from short lines in
                // the input files, becomes one processing-error message carrying only the
                // exception text.
                calculator.Messages.Enqueue(new CopCaseProcessingError(exc.Message));
                return false;
            }
        }

        /// <summary>
        /// Parses every composition file into a PreparedStream before importing any of them, so one
        /// malformed file aborts the whole import with no mixture saved. Each stream is then
        /// imported into the calculator in turn.
        /// </summary>
        public static bool TryImportMixture(TFCalculator calculator, string folder)
        {
            if (string.IsNullOrWhiteSpace(folder))
            {
                calculator.Messages.Enqueue(new FolderNotSpecified());
                return false;
            }
            if (!Directory.Exists(folder))
            {
                calculator.Messages.Enqueue(new FolderNotFound(folder));
                return false;
            }
            // Composition rows are resolved by name against the current set, which must be a
            // custom set imported earlier.
            if (calculator.ComponentSet == null || !(calculator.ComponentSet is CustomComponentSet))
            {
                calculator.Messages.Enqueue(new CopComponentSetNotLoaded());
                return false;
            }

            try
            {
                var preparedStreams = new List<PreparedStream>();
                var streamsFolder = Path.Combine(folder, streams_folder_name);

                // An existing Streams folder takes precedence; the top-level legacy file is then
                // ignored even if it is present.
                if (Directory.Exists(streamsFolder))
                {
                    var streamPaths = Directory.GetFiles(streamsFolder, stream_file_pattern);
                    // A Streams folder with no matching files is an error rather than a fallback
                    // to the legacy file.
                    if (streamPaths.Length == 0)
                    {
                        calculator.Messages.Enqueue(new CopCaseFilesMissing(
                            new[] { Path.Combine(streams_folder_name, stream_file_pattern) }));
                        return false;
                    }
                    // Sorting fixes the import order, and so the order in which unique names are
                    // taken, regardless of how the file system lists the files.
                    Array.Sort(streamPaths, StringComparer.OrdinalIgnoreCase);
                    foreach (var streamPath in streamPaths)
                    {
                        var streamName = ExtractStreamName(Path.GetFileNameWithoutExtension(streamPath));
                        preparedStreams.Add(PrepareStream(calculator.ComponentSet, streamPath, streamName));
                    }
                }
                else
                {
                    var legacyPath = Path.Combine(folder, frostin_file);
                    if (!File.Exists(legacyPath))
                    {
                        calculator.Messages.Enqueue(new CopCaseFilesMissing(new[] { frostin_file }));
                        return false;
                    }
                    // The legacy file's mixture is named after the component set.
                    preparedStreams.Add(PrepareStream(calculator.ComponentSet, legacyPath,
                        calculator.ComponentSet.Name));
                }

                // Each import rebuilds the calculator's user mixture, so after the loop it holds
                // the last stream.
                foreach (var stream in preparedStreams)
                    ImportPreparedStream(calculator, stream);

                return true;
            }
            catch (Exception exc)
            {
                calculator.Messages.Enqueue(new CopCaseProcessingError(exc.Message));
                return false;
            }
        }

        /// <summary>
        /// Builds a component set and mixture JSON from file contents keyed by relative path, e.g.
        /// "Streams/Frostin_A.txt". Unlike the folder route, it throws FormatException on bad input
        /// and does not call Save, ComponentSets.Add or SaveMixture. The built set is handed back
        /// through componentSet. The result maps each mixture name to its JSON, keyed ignoring
        /// case.
        /// </summary>
        public static Dictionary<string, string> ReadCaseDocuments(
            TFCalculator calculator,
            string name,
            IReadOnlyDictionary<string, string> files,
            out CustomComponentSet componentSet)
        {
            var missing = new[] { eosprop_file, eoskij_file, frostdb_file }
                .Where(file => !files.ContainsKey(file)).ToArray();
            if (missing.Length > 0)
                throw new FormatException("The folder is missing " + string.Join(", ", missing) + ".");

            using (var propertyReader = new StringReader(files[eosprop_file]))
            using (var frostDbReader = new StringReader(files[frostdb_file]))
                componentSet = BuildComponentSet(calculator, name,
                    ReadAllLines(propertyReader), frostDbReader);

            // An empty set is rejected here, while the folder route accepts one; a count of zero
            // in the property file produces this.
            if (componentSet.Items.Count == 0)
                throw new FormatException("The COP component set is empty.");

            using (var kijReader = new StringReader(files[eoskij_file]))
            {
                // The bare file name is passed as path only for the CopAsymmetricBips message,
                // which is still queued on the calculator before this throws.
                if (!TryParseEosKij(calculator, eoskij_file, ReadAllLines(kijReader), componentSet))
                    throw new FormatException("The binary interaction parameters in eoskij_in.txt must be symmetric.");
            }

            var results = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var streamPrefix = streams_folder_name + "/";
            // Only direct children of Streams/ qualify: the IndexOf check rejects any further '/'
            // after the prefix, so Streams/sub/Frostin_A.txt is ignored. The prefix and extension
            // match ignoring case, so streams/frostin_a.TXT counts.
            var streamFiles = files.Keys
                .Where(file => file.StartsWith(streamPrefix + stream_file_prefix, StringComparison.OrdinalIgnoreCase)
                    && file.EndsWith(".txt", StringComparison.OrdinalIgnoreCase)
                    && file.IndexOf('/', streamPrefix.Length) < 0)
                .OrderBy(file => file, StringComparer.OrdinalIgnoreCase)
                .ToArray();

            // Stream entries take precedence as in the folder route, but here an absence of stream
            // entries falls back to the top-level file.
            if (streamFiles.Length == 0 && !files.ContainsKey(frostin_file))
                throw new FormatException("The folder must contain " + frostin_file + " or "
                    + streamPrefix + stream_file_pattern + ".");

            var sourcePaths = streamFiles.Length == 0
                ? new[] { frostin_file }
                : streamFiles;

            foreach (var path in sourcePaths)
            {
                // The legacy file's mixture takes the caller's name; a stream file's mixture takes
                // the text after the prefix.
                var mixtureName = path == frostin_file
                    ? name
                    : ExtractStreamName(Path.GetFileNameWithoutExtension(path));
                // An empty name comes from a file named exactly Frostin_.txt. The 120-character
                // limit applies to the derived name, not to the path.
                if (string.IsNullOrWhiteSpace(mixtureName) || mixtureName.Length > 120)
                    throw new FormatException("A stream file must have a name of up to 120 characters after "
                        + stream_file_prefix + ".");

                using (var streamReader = new StringReader(files[path]))
                {
                    var stream = PrepareStream(componentSet, path, mixtureName, streamReader);
                    // Each mixture is built as its own object rather than in the calculator's user
                    // mixture, with the same three completing steps in the same order as
                    // ImportPreparedStream.
                    var mixture = new Mixture.Mixture(calculator);
                    foreach (var component in stream.Components)
                        mixture.AddComponent(component);
                    mixture.CompleteAdding();
                    mixture.ConvertLoadedMolarWeightsToDisplayBasis();
                    // Names equal ignoring case, e.g. from Frostin_A.txt and Frostin_a.txt in a
                    // map with case-sensitive keys, make Add throw ArgumentException.
                    results.Add(mixtureName, mixture.ExportJson());
                }
            }

            return results;
        }

        /// <summary>
        /// Joins each property record with the solid-phase row of the same name, matched ignoring
        /// case. A component with no row gets NaN for every solid-phase argument. Components are
        /// added in the order the property dictionary enumerates them.
        /// </summary>
        static CustomComponentSet BuildComponentSet(TFCalculator calculator, string componentSetName,
            string[] propertyLines, TextReader frostDbReader)
        {
            var eospropRecords = ParseEosProp(propertyLines);
            var frostdbRecords = ParseFrostDb(frostDbReader);

            var componentSet = new CustomComponentSet(calculator, componentSetName);

            foreach (var r in eospropRecords.Values)
            {
                FrostDbRecord db;
                frostdbRecords.TryGetValue(r.Name, out db);

                var comp = new CustomComponent(componentSet, r.Name, r.MolarMass, r.CriticalTemperature, r.CriticalPressure, r.AcentricFactor,
                    db != null ? db.Tt : double.NaN, db != null ? db.Pt : double.NaN, db != null ? db.DHm : double.NaN, db != null ? db.DCpm : double.NaN,
                    db != null ? db.Dv : double.NaN, db != null ? db.Tt1 : double.NaN, db != null ? db.DHm1 : double.NaN,
                    db != null ? db.Tt2 : double.NaN, db != null ? db.DHm2 : double.NaN, db != null ? db.Tt3 : double.NaN,
                    db != null ? db.DHm3 : double.NaN, db != null ? db.Tt4 : double.NaN, db != null ? db.DHm4 : double.NaN,
                    r.PolynomialHeatCapacityCoefficients);

                componentSet.Add(comp);
            }

            return componentSet;
        }

        /// <summary>
        /// Opens the file for shared reading and disposes the reader once the rows have been
        /// parsed.
        /// </summary>
        static PreparedStream PrepareStream(IComponentSet<PureFluid.Component> componentSet,
            string path, string mixtureName)
        {
            using (var reader = OpenSharedRead(path))
                return PrepareStream(componentSet, path, mixtureName, reader);
        }

        /// <summary>
        /// Turns composition rows into mixture components. It throws FormatException, naming the
        /// file and line, for an unknown component, for more than 50 DLL components, or for a
        /// stream with no positive fraction.
        /// </summary>
        static PreparedStream PrepareStream(IComponentSet<PureFluid.Component> componentSet,
            string path, string mixtureName, TextReader reader)
        {
            var stream = new PreparedStream { Name = mixtureName };
            var totalDllComponents = 0;

            foreach (var row in ParseFrostIn(path, reader))
            {
                // Only an exact zero is skipped; a fraction such as 1e-12 is kept. Skipped rows
                // are never looked up, so a zero row may name a component that is absent from the
                // set.
                if (row.Fraction == 0.0) continue;

                var fluidComponent = componentSet.FromName(row.Name);
                if (fluidComponent == null)
                {
                    throw InvalidFrostIn(path, row.LineNumber,
                        "Component '" + row.Name + "' does not exist in component set '"
                        + componentSet.Name + "'.");
                }

                // The limit counts DllComponentCount summed over rows, not rows: e.g. three
                // components of 20 each fail on the third row, at a total of 60.
                totalDllComponents += fluidComponent.DllComponentCount;
                if (totalDllComponents > 50)
                {
                    throw InvalidFrostIn(path, row.LineNumber,
                        string.Format("The stream exceeds the maximum of {0} DLL components.",
                            50));
                }

                // Whether the fraction is flagged as molar depends only on whether the component's
                // TriplePointTemperature is a number rather than NaN.
                var molarFraction = !double.IsNaN(fluidComponent.TriplePointTemperature);
                stream.Components.Add(new MixtureComponent(fluidComponent, row.Fraction,
                    molarFraction));
            }

            if (stream.Components.Count == 0)
            {
                throw InvalidFrostIn(path, 1,
                    "The stream must contain at least one positive component fraction.");
            }

            return stream;
        }

        /// <summary>
        /// Replaces the calculator's user mixture and selected components with the stream's
        /// components, completes and converts the mixture, refreshes the calculator, then saves it.
        /// The name passed to SaveMixture comes from Mixtures.GetUniqueName, not directly from the
        /// stream.
        /// </summary>
        static void ImportPreparedStream(TFCalculator calculator, PreparedStream stream)
        {
            calculator.UserMixture.Clear();
            calculator.SelectedComponents.Items.Clear();

            foreach (var mixtureComponent in stream.Components)
            {
                calculator.UserMixture.AddComponent(mixtureComponent);
                calculator.SelectedComponents.Items.Add(mixtureComponent.FluidComponent);
            }

            calculator.UserMixture.CompleteAdding();
            calculator.UserMixture.ConvertLoadedMolarWeightsToDisplayBasis();
            calculator.RefreshAvailableComponents();

            var uniqueName = calculator.Mixtures.GetUniqueName(stream.Name);
            calculator.SaveMixture(uniqueName);
            calculator.RefreshUserMixtureState();
        }

        /// <summary>
        /// Holds one validated stream between parsing and import, so that every file can be checked
        /// before any mixture is saved.
        /// </summary>
        sealed class PreparedStream
        {
            public string Name;
            public readonly List<MixtureComponent> Components
                = new List<MixtureComponent>();
        }

        /// <summary>
        /// Removes the prefix, ignoring case. A name without it, or a null or empty name, is
        /// returned unchanged: Frostin_Feed gives Feed, and Feed stays Feed.
        /// </summary>
        static string ExtractStreamName(string fileNameWithoutExtension)
        {
            if (string.IsNullOrEmpty(fileNameWithoutExtension))
                return fileNameWithoutExtension;

            if (fileNameWithoutExtension.StartsWith(stream_file_prefix, StringComparison.OrdinalIgnoreCase))
                return fileNameWithoutExtension.Substring(stream_file_prefix.Length);

            return fileNameWithoutExtension;
        }

        /// <summary>
        /// The file name is the sanitized set name plus .json, placed in
        /// TFCalculator.CustomComponentSetsDirectory.
        /// </summary>
        static string GetCustomComponentSetFilePath(string componentSetName)
        {
            var fileName = SanitizeFileName(componentSetName) + ".json";
            return Path.Combine(TFCalculator.CustomComponentSetsDirectory, fileName);
        }

        /// <summary>
        /// Replaces each character that is invalid in file names with '_' and trims the result;
        /// e.g. " Case:1 " becomes "Case_1". A null or blank name, or a blank result, becomes
        /// "Component Set".
        /// </summary>
        static string SanitizeFileName(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
                return "Component Set";

            var invalidChars = Path.GetInvalidFileNameChars();
            var sanitized = new StringBuilder(name.Length);

            foreach (var ch in name.Trim())
            {
                if (Array.IndexOf(invalidChars, ch) >= 0)
                    sanitized.Append('_');
                else
                    sanitized.Append(ch);
            }

            var result = sanitized.ToString().Trim();
            return string.IsNullOrWhiteSpace(result) ? "Component Set" : result;
        }

        /// <summary>
        /// One component parsed from the property file. After parsing, its coefficient array always
        /// has exactly seven entries.
        /// </summary>
        class EosPropRecord
        {
            public int Index;
            public string Name;
            public double CriticalTemperature;
            public double CriticalPressure;
            public double AcentricFactor;
            public double MolarMass;
            public double[] PolynomialHeatCapacityCoefficients;
        }

        /// <summary>
        /// Five blocks of five values from one FrostDB.csv row (columns 1 to 25), each ordered Tt,
        /// DHm, Pt, Dv, DCpm. NaN marks an absent or unparsable cell.
        /// </summary>
        class FrostDbRecord
        {
            public double Tt, DHm, Pt, Dv, DCpm;
            public double Tt1, DHm1, Pt1, Dv1, DCpm1;
            public double Tt2, DHm2, Pt2, Dv2, DCpm2;
            public double Tt3, DHm3, Pt3, Dv3, DCpm3;
            public double Tt4, DHm4, Pt4, Dv4, DCpm4;
        }

        /// <summary>
        /// One composition row. LineNumber is the 1-based file line quoted in error messages.
        /// </summary>
        class CompositionRecord
        {
            public int LineNumber;
            public string Name;
            public double Fraction;
        }

        /// <summary>
        /// Reads a count line, then four lines per component: index and name (third token), then
        /// the four values stored as critical temperature, critical pressure, acentric factor and
        /// molar mass, then the coefficients, then a skipped line. A short line, a bad number or a
        /// missing line throws, and the caller queues the error or lets it propagate.
        /// </summary>
        static Dictionary<string, EosPropRecord> ParseEosProp(string[] lines)
        {
            var map = new Dictionary<string, EosPropRecord>(StringComparer.OrdinalIgnoreCase);
            int i = 0;

            // Only the first token of the count line is used; anything after it is ignored.
            int numComps = int.Parse(lines[i++].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries)[0]);
            var inv = CultureInfo.InvariantCulture;

            for (int c = 0; c < numComps; c++)
            {
                var line1 = lines[i++].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                int idx = int.Parse(line1[0]);
                string name = line1[2];

                var line2 = lines[i++].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                double tc = double.Parse(line2[0], inv);
                // The second value is multiplied by 0.101325 before it is stored as
                // CriticalPressure.
                double pc = double.Parse(line2[1], inv) * 0.101325;
                double omega = double.Parse(line2[2], inv);
                double mm = double.Parse(line2[3], inv);

                var line3 = lines[i++].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                double[] a = line3.Select(s => double.Parse(s, inv)).ToArray();

                // n ends at the index of the last nonzero coefficient, or at -1 when all are zero.
                int n = a.Length - 1;
                while (n >= 0 && a[n] == 0) n--;

                // Pads with zeros or truncates to exactly seven entries: four values leave a[4] to
                // a[6] at zero, and nine values drop the last two.
                if (a.Length != 7)
                    Array.Resize(ref a, 7);

                // A non-empty, all-zero coefficient line becomes 2.5 followed by zeros, and an
                // empty line stays all zeros. Because n is found before truncation, "0 0 0 0 0 0 0
                // 5" keeps all zeros.
                if (line3.Length != 0 && n < 0)
                    a[0] = 2.5;

                // The skipped line is not inspected, so a missing separator shifts every following
                // record by one line.
                i++; // blank line

                // A repeated name, compared ignoring case, replaces the earlier record.
                map[name] = new EosPropRecord
                {
                    Index = idx,
                    Name = name,
                    CriticalTemperature = tc,
                    CriticalPressure = pc,
                    AcentricFactor = omega,
                    MolarMass = mm,
                    PolynomialHeatCapacityCoefficients = a
                };
            }
            return map;
        }

        /// <summary>
        /// Skips one header line, then maps each row's trimmed first column to a record. Blank rows
        /// and rows without exactly 26 comma-separated fields are skipped without a message.
        /// </summary>
        static Dictionary<string, FrostDbRecord> ParseFrostDb(TextReader reader)
        {
            var records = new Dictionary<string, FrostDbRecord>(StringComparer.OrdinalIgnoreCase);
            reader.ReadLine(); // header

            string line;
            // Every pressure cell is multiplied by this factor.
            const double bar = 0.001;
            CultureInfo culture = CultureInfo.InvariantCulture;

            while ((line = reader.ReadLine()) != null)
            {
                if (string.IsNullOrWhiteSpace(line)) continue;

                string[] t = line.Split(',');
                if (t.Length != 26) continue;

                // Temperatures are offset by 273.15 and pressures scaled by 0.001; a NaN cell
                // stays NaN through both.
                var rec = new FrostDbRecord
                {
                    Tt = ParseDouble(t[1], culture) + 273.15,
                    DHm = ParseDouble(t[2], culture),
                    Pt = ParseDouble(t[3], culture) * bar,
                    Dv = ParseDouble(t[4], culture),
                    DCpm = ParseDouble(t[5], culture),

                    Tt1 = ParseDouble(t[6], culture) + 273.15,
                    DHm1 = ParseDouble(t[7], culture),
                    Pt1 = ParseDouble(t[8], culture) * bar,
                    Dv1 = ParseDouble(t[9], culture),
                    DCpm1 = ParseDouble(t[10], culture),

                    Tt2 = ParseDouble(t[11], culture) + 273.15,
                    DHm2 = ParseDouble(t[12], culture),
                    Pt2 = ParseDouble(t[13], culture) * bar,
                    Dv2 = ParseDouble(t[14], culture),
                    DCpm2 = ParseDouble(t[15], culture),

                    Tt3 = ParseDouble(t[16], culture) + 273.15,
                    DHm3 = ParseDouble(t[17], culture),
                    Pt3 = ParseDouble(t[18], culture) * bar,
                    Dv3 = ParseDouble(t[19], culture),
                    DCpm3 = ParseDouble(t[20], culture),

                    Tt4 = ParseDouble(t[21], culture) + 273.15,
                    DHm4 = ParseDouble(t[22], culture),
                    Pt4 = ParseDouble(t[23], culture) * bar,
                    Dv4 = ParseDouble(t[24], culture),
                    DCpm4 = ParseDouble(t[25], culture)
                };

                // Defaults apply only to the first block: when its DHm is present, a missing Dv or
                // DCpm becomes 0, while blocks 1 to 4 keep NaN.
                if (!double.IsNaN(rec.DHm))
                {
                    if (double.IsNaN(rec.Dv)) rec.Dv = 0.0;
                    if (double.IsNaN(rec.DCpm)) rec.DCpm = 0.0;
                }

                // A later row with the same name, ignoring case, replaces the earlier one.
                records[t[0].Trim()] = rec;
            }
            return records;
        }

        static FormatException InvalidFrostIn(string path, int line, string message)
        {
            return new FormatException(string.Format("COP stream '{0}', line {1}: {2}",
                Path.GetFileName(path), line, message));
        }

        static List<CompositionRecord> ParseFrostIn(string path, TextReader reader)
        {
            var records = new List<CompositionRecord>();
            CultureInfo inv = CultureInfo.InvariantCulture;

            // Empty input gives a null first line, which becomes an empty token list and fails the
            // count check.
            var firstTokens = (reader.ReadLine() ?? string.Empty).Split(new[] { ' ', '\t' },
                StringSplitOptions.RemoveEmptyEntries);
            int numComps;
            if (firstTokens.Length == 0 || !int.TryParse(firstTokens[0], NumberStyles.Integer, inv, out numComps)
                || numComps <= 0)
            {
                throw InvalidFrostIn(path, 1, "Expected a positive integer component count.");
            }

            for (int line = 2; line <= 5; line++)
            {
                if (reader.ReadLine() == null)
                    throw InvalidFrostIn(path, line, "Unexpected end of file in stream conditions.");
            }

            for (int i = 0; i < numComps; i++)
            {
                string raw = reader.ReadLine();
                // Rows must be consecutive, so row i is file line i + 6; a blank line is not
                // skipped and fails the token check.
                int lineNumber = i + 6;
                if (raw == null)
                {
                    throw InvalidFrostIn(path, lineNumber,
                        string.Format("Expected component row {0} of {1}.", i + 1, numComps));
                }

                // The name is the text between the first '!' and any second one: "3 0.25 !
                // Methane" gives index 3, fraction 0.25 and name Methane.
                var split = raw.Split(new[] { '!' });
                string data = split[0].Trim();
                string name = split.Length > 1 ? split[1].Trim() : string.Empty;

                var tokens = data.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                if (tokens.Length < 2)
                    throw InvalidFrostIn(path, lineNumber, "Expected a component index and fraction.");

                int compIndex;
                if (!int.TryParse(tokens[0], NumberStyles.Integer, inv, out compIndex))
                    throw InvalidFrostIn(path, lineNumber, "Expected an integer component index.");

                double frac;
                // AllowThousands lets "1,000" parse as 1000. Negative, NaN and infinite values are
                // rejected, but a fraction above 1 passes, and fractions are not checked to sum to
                // one here.
                if (!double.TryParse(tokens[1], NumberStyles.Float | NumberStyles.AllowThousands,
                    inv, out frac) || double.IsNaN(frac) || double.IsInfinity(frac) || frac < 0.0)
                {
                    throw InvalidFrostIn(path, lineNumber,
                        "Expected a finite, non-negative component fraction.");
                }

                // An unnamed row becomes "Component N", so PrepareStream only finds it if the set
                // has a component with exactly that name.
                if (string.IsNullOrEmpty(name))
                    name = string.Format("Component {0}", compIndex);

                records.Add(new CompositionRecord
                {
                    LineNumber = lineNumber,
                    Name = name,
                    Fraction = frac
                });
            }

            return records;
        }

        /// <summary>
        /// Clears only the VLE table, then reads the third and fourth numbers before '!' as the
        /// pair's two values and adds the first to both VLE and SFE tables for the two names after
        /// '!'. Blank, short or unnamed rows are skipped, as are rows naming an unknown component.
        /// The first row with unequal values queues CopAsymmetricBips and returns false, leaving
        /// the tables partly filled.
        /// </summary>
        static bool TryParseEosKij(TFCalculator calculator, string path, string[] lines,
            CustomComponentSet componentSet)
        {
            CultureInfo culture = CultureInfo.InvariantCulture;
            componentSet.CubicBipVle.Clear();

            foreach (string raw in lines)
            {
                if (string.IsNullOrWhiteSpace(raw))
                    continue;
                
                string[] split = raw.Split(new[] { '!' });
                string[] nums = split[0].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                if (nums.Length < 4)
                    continue;
                
                // double.Parse throws on a malformed value, unlike the short rows that are
                // skipped. The comparison is exact, so 0.1 and 0.10000001 count as unequal.
                double yij = double.Parse(nums[2], culture);
                double yji = double.Parse(nums[3], culture);
                if (yji != yij)
                {
                    calculator.Messages.Enqueue(new CopAsymmetricBips(path));
                    return false;
                }

                string[] names = split.Length > 1 ? split[1].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries) : new string[0];
                if (names.Length < 2)
                    continue;

                PureFluid.Component c1 = componentSet.FromName(names[0]);
                PureFluid.Component c2 = componentSet.FromName(names[1]);
                if (c1 == null || c2 == null)
                    continue;

                // Only the first coefficient is set; the other three are zero.
                componentSet.CubicBipVle.Add(c1, c2, new BipCoefficients(yij, 0, 0, 0));
                componentSet.CubicBipSfe.Add(c1, c2, new BipCoefficients(yij, 0, 0, 0));
            }
            
            return true;
        }
        
        /// <summary>
        /// Empty or unparsable text gives NaN, and so does -32767 (within 1e-6), so callers need
        /// only check for NaN. NumberStyles.Any also accepts signs, exponents, thousands separators
        /// and the currency symbol.
        /// </summary>
        static double ParseDouble(string s, CultureInfo culture)
        {
            if (double.TryParse(s, NumberStyles.Any, culture, out double d))
            {
                if (Math.Abs(d + 32767) < 1e-6)
                    return double.NaN;
                return d;
            }
            return double.NaN;
        }

        /// <summary>
        /// FileShare.ReadWrite lets the file open even while another process holds it open for
        /// writing. The caller disposes the returned reader, which also closes the stream.
        /// </summary>
        static StreamReader OpenSharedRead(string path)
        {
            return new StreamReader(new FileStream(path, FileMode.Open, FileAccess.Read,
                FileShare.ReadWrite));
        }

        static string[] ReadAllLinesShared(string path)
        {
            using (var reader = OpenSharedRead(path))
                return ReadAllLines(reader);
        }

        /// <summary>
        /// Collects lines until the reader returns null. Taking any TextReader lets the file and
        /// in-memory routes share one splitter.
        /// </summary>
        static string[] ReadAllLines(TextReader reader)
        {
            var lines = new List<string>();
            string line;
            while ((line = reader.ReadLine()) != null)
                lines.Add(line);
            return lines.ToArray();
        }
    }
}
