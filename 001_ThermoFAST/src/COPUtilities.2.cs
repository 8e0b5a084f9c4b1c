using System;
using System.Collections.Generic;
using System.Text;
using System.Globalization;
using System.IO;
using System.Linq;
using ThermoFAST.Bip;
using ThermoFAST.Message;
using ThermoFAST.PureFluid;

namespace ThermoFAST
{
    /// <summary>
    /// Utilities for importing legacy COP calculator cases (Frostin.txt, eosprop_in.txt, eoskij_in.txt, FrostDB.csv) into ThermoFAST.
    /// </summary>
    public static class COPUtilities
    {
        private const string FrostInFile = "Frostin.txt";
        private const string EosPropFile = "eosprop_in.txt";
        private const string EosKijFile = "eoskij_in.txt";
        private const string FrostDbFile = "FrostDB.csv";
        private const string StreamsFolderName = "Streams";
        private const string StreamFilePrefix = "Frostin_";
        private const string StreamFilePattern = "Frostin_*.txt";

        /// <summary>
        /// Imports a legacy COP case folder: creates a custom component set named after the folder and
        /// imports the mixture(s) of the case into it.
        /// </summary>
        public static bool TryImportCase(TFCalculator calculator, string folder)
        {
            // Step 1: parse component set files and register the new set in the component sets.
            if (!TryImportComponentSet(calculator, folder))
            {
                return false;
            }

            // Step 2: parse Frostin.txt (or Streams\\Frostin_*.txt) and save each mixture
            // under the imported component set.
            if (!TryImportMixture(calculator, folder))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Reads the legacy component set files (eosprop_in.txt, eoskij_in.txt, FrostDB.csv) from <paramref name="folder"/>,
        /// saves them as a CustomComponentSet JSON file, and selects it as the active calculator component set.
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

            string eosPropPath = Path.Combine(folder, EosPropFile);
            string eosKijPath = Path.Combine(folder, EosKijFile);
            string frostDbPath = Path.Combine(folder, FrostDbFile);

            var missing = new List<string>();
            if (!File.Exists(eosPropPath)) missing.Add(EosPropFile);
            if (!File.Exists(eosKijPath)) missing.Add(EosKijFile);
            if (!File.Exists(frostDbPath)) missing.Add(FrostDbFile);
            if (missing.Count > 0)
            {
                calculator.Messages.Enqueue(new CopCaseFilesMissing(missing));
                return false;
            }

            try
            {
                Dictionary<string, EosPropRecord> eosProps = ParseEosProp(eosPropPath);
                Dictionary<string, FrostDbRecord> frostDb = ParseFrostDb(frostDbPath);

                // The folder name gives the set name. GetUniqueName is used so that importing the
                // same folder twice does not clash with an existing set.
                string componentSetName = calculator.ComponentSets.GetUniqueName(new DirectoryInfo(folder).Name);
                CustomComponentSet customSet = new CustomComponentSet(calculator, componentSetName);

                var matchedNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                foreach (EosPropRecord eos in eosProps.Values)
                {
                    FrostDbRecord db;
                    // A component without a FrostDB row still gets a CustomComponent, but every
                    // solid-phase property is NaN. TryImportMixtureFromFile then adds it with no
                    // triple point.
                    frostDb.TryGetValue(eos.Name, out db);
                    if (db != null)
                    {
                        matchedNames.Add(eos.Name);
                    }

                    CustomComponent component = new CustomComponent(
                        customSet,
                        eos.Name,
                        eos.MolarMass,
                        eos.CriticalTemperature,
                        eos.CriticalPressure,
                        eos.AcentricFactor,
                        db != null ? db.Tt : double.NaN,
                        db != null ? db.Pt : double.NaN,
                        db != null ? db.DHm : double.NaN,
                        db != null ? db.DCpm : double.NaN,
                        db != null ? db.Dv : double.NaN,
                        db != null ? db.Tt1 : double.NaN,
                        db != null ? db.DHm1 : double.NaN,
                        db != null ? db.Tt2 : double.NaN,
                        db != null ? db.DHm2 : double.NaN,
                        db != null ? db.Tt3 : double.NaN,
                        db != null ? db.DHm3 : double.NaN,
                        db != null ? db.Tt4 : double.NaN,
                        db != null ? db.DHm4 : double.NaN,
                        eos.PolynomialHeatCapacityCoefficients);
                    customSet.Add(component);
                }

                calculator.ComponentSets.Add(customSet);
                calculator.ComponentSet = customSet;

                // The binary parameters are parsed only after the set is registered and selected.
                // The set still stays registered and active when this returns false, and no JSON
                // file is saved for it.
                if (!TryParseEosKij(calculator, eosKijPath, customSet))
                {
                    return false;
                }

                string customSetPath = GetCustomComponentSetFilePath(componentSetName);
                customSet.Save(customSetPath);

                return true;
            }
            catch (Exception ex)
            {
                calculator.Messages.Enqueue(new CopCaseProcessingError(ex.Message));
                return false;
            }
        }

        /// <summary>
        /// Reads mixture(s) from the legacy <paramref name="folder"/> and applies them to the calculator.
        /// If a <c>Streams</c> subfolder exists, each <c>Frostin_*.txt</c> file in it is imported as one mixture;
        /// otherwise a single <c>Frostin.txt</c> directly in the folder is imported. Each mixture is saved
        /// under the active component set, which must be a custom component set.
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

            // Mixtures are looked up by name in the active set, and only a CustomComponentSet is
            // accepted. TryImportCase meets this condition because TryImportComponentSet selects
            // the new set.
            if (calculator.ComponentSet == null || !(calculator.ComponentSet is CustomComponentSet))
            {
                calculator.Messages.Enqueue(new CopComponentSetNotLoaded());
                return false;
            }

            string streamsFolder = Path.Combine(folder, StreamsFolderName);
            if (Directory.Exists(streamsFolder))
            {
                string[] streamFiles = Directory.GetFiles(streamsFolder, StreamFilePattern);
                if (streamFiles.Length == 0)
                {
                    calculator.Messages.Enqueue(new CopCaseFilesMissing(new[] { Path.Combine(StreamsFolderName, StreamFilePattern) }));
                    return false;
                }

                // Files are sorted without regard to case so they import in a fixed order. Since
                // each import replaces the active mixture, the last file in that order is the one
                // left active.
                Array.Sort(streamFiles, StringComparer.OrdinalIgnoreCase);
                bool allSucceeded = true;
                foreach (string streamFile in streamFiles)
                {
                    string mixtureName = ExtractStreamName(Path.GetFileNameWithoutExtension(streamFile));
                    if (!TryImportMixtureFromFile(calculator, streamFile, mixtureName))
                    {
                        // A failed stream does not stop the loop. The remaining files are still
                        // imported, and the method reports false only after all of them have run.
                        allSucceeded = false;
                    }
                }

                return allSucceeded;
            }

            // No Streams subfolder: parse a single Frostin.txt directly in the folder.
            string frostInPath = Path.Combine(folder, FrostInFile);
            if (!File.Exists(frostInPath))
            {
                calculator.Messages.Enqueue(new CopCaseFilesMissing(new[] { FrostInFile }));
                return false;
            }

            // Name the mixture after the active component set.
            string mixtureNameFallback = calculator.ComponentSet.Name;
            return TryImportMixtureFromFile(calculator, frostInPath, mixtureNameFallback);
        }

        /// <summary>
        /// Parses <paramref name="frostInPath"/>, populates the calculator's UserMixture and selected components,
        /// then saves the mixture under the named mixture (so it appears in the mixtures submenu).
        /// </summary>
        private static bool TryImportMixtureFromFile(TFCalculator calculator, string frostInPath, string mixtureName)
        {
            try
            {
                List<CompositionRecord> compositions = ParseFrostIn(frostInPath);

                // The active mixture and selection are cleared before every file. When several
                // stream files are imported, each one replaces the previous mixture, and only the
                // saved copy of it remains.
                calculator.UserMixture.Clear();
                calculator.SelectedComponents.Items.Clear();

                foreach (CompositionRecord comp in compositions)
                {
                    // Zero and negative fractions are dropped silently. A component listed with 0
                    // never reaches the component lookup, so no missing-component message is
                    // raised for it.
                    if (comp.Fraction <= 0) continue;

                    ThermoFAST.PureFluid.Component component = calculator.ComponentSet.FromName(comp.Name);
                    if (component == null)
                    {
                        calculator.Messages.Enqueue(new ComponentSetDoesNotContainComponent(calculator.ComponentSet.Name, comp.Name));
                        continue;
                    }

                    // The limit counts DllComponentCount, not the number of listed components, so
                    // one component can use more than one slot. Reaching the limit aborts the
                    // whole mixture, and that mixture is never saved.
                    if (calculator.SelectedComponents.DllComponentCount + component.DllComponentCount > 50)
                    {
                        calculator.Messages.Enqueue(new TooManyComponents());
                        return false;
                    }

                    bool hasTriplePoint = !double.IsNaN(component.TriplePointTemperature);
                    calculator.UserMixture.AddComponent(component, comp.Fraction, hasTriplePoint);
                    calculator.SelectedComponents.Items.Add(component);
                }

                calculator.UserMixture.CompleteAdding();
                calculator.RefreshAvailableComponents();

                // Name with the provided name; SaveMixture appends to the active component set's mixture library.
                string uniqueName = calculator.Mixtures.GetUniqueName(mixtureName);
                calculator.SaveMixture(uniqueName);

                calculator.RefreshUserMixtureState();
                return true;
            }
            catch (Exception ex)
            {
                calculator.Messages.Enqueue(new CopCaseProcessingError(ex.Message));
                return false;
            }
        }

        /// <summary>
        /// Strips the standard <c>Frostin_</c> prefix from a stream file name, if present.
        /// E.g. <c>Frostin_re134a_water.txt</c> -> <c>re134a_water</c>.
        /// </summary>
        private static string ExtractStreamName(string fileNameWithoutExtension)
        {
            // The prefix is matched without regard to case. A file named exactly "Frostin_" would
            // yield an empty mixture name.
            if (string.IsNullOrEmpty(fileNameWithoutExtension)) return fileNameWithoutExtension;
            if (fileNameWithoutExtension.StartsWith(StreamFilePrefix, StringComparison.OrdinalIgnoreCase))
            {
                return fileNameWithoutExtension.Substring(StreamFilePrefix.Length);
            }
            return fileNameWithoutExtension;
        }

        private static string GetCustomComponentSetFilePath(string componentSetName)
        {
            string fileName = SanitizeFileName(componentSetName) + ".json";
            return Path.Combine(TFCalculator.CustomComponentSetsDirectory, fileName);
        }

        private static string SanitizeFileName(string name)
        {
            // This fallback keeps a blank name, or one that is only whitespace after trimming,
            // from producing a bare ".json" file name.
            if (string.IsNullOrWhiteSpace(name)) return "Component Set";

            char[] invalid = Path.GetInvalidFileNameChars();
            var sb = new StringBuilder(name.Length);
            foreach (char c in name.Trim())
            {
                // Each character that is not allowed in a file name becomes '_', so "A/B" becomes
                // "A_B".
                sb.Append(Array.IndexOf(invalid, c) >= 0 ? '_' : c);
            }

            string sanitized = sb.ToString().Trim();
            return string.IsNullOrWhiteSpace(sanitized) ? "Component Set" : sanitized;
        }

        /// <summary>
        /// Parses a COP eosprop_in.txt file. Critical pressures are scaled by 0.101325 on import.
        /// Heat capacity polynomial coefficients are padded or truncated to 7 entries.
        /// </summary>
        private static Dictionary<string, EosPropRecord> ParseEosProp(string path)
        {
            var result = new Dictionary<string, EosPropRecord>(StringComparer.OrdinalIgnoreCase);
            string[] lines = ReadAllLinesShared(path);

            int idx = 0;
            // Only the first token of the first line is read, as the component count. Each
            // component then takes exactly four lines: a header, the critical data, the
            // heat-capacity coefficients and one skipped line.
            int n = int.Parse(lines[idx++].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries)[0]);

            CultureInfo culture = CultureInfo.InvariantCulture;

            for (int i = 0; i < n; i++)
            {
                string[] header = lines[idx++].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                int componentIndex = int.Parse(header[0]);
                // The name is the third token of the header. A later component with the same name,
                // compared without regard to case, replaces the earlier one.
                string name = header[2];

                string[] fluidLine = lines[idx++].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                double tc = double.Parse(fluidLine[0], culture);
                double pcBar = double.Parse(fluidLine[1], culture);
                double acf = double.Parse(fluidLine[2], culture);
                double mw = double.Parse(fluidLine[3], culture);
                // The file value is multiplied by 0.101325, so 40 becomes 4.05300; the result is
                // stored as CriticalPressure and later passed to CustomComponent.
                double pcKpa = pcBar * 0.101325;

                double[] polyCo = lines[idx++]
                    .Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries)
                    .Select(s => double.Parse(s, culture))
                    .ToArray();

                // Find the last non-zero coefficient.
                int last = polyCo.Length - 1;
                while (last >= 0 && polyCo[last] == 0.0) last--;

                // If all zeros (degenerate), use the default coefficients.
                if (last < 0 && polyCo.Length > 0)
                {
                    // When every coefficient is zero, the first one becomes 2.5 and the rest stay
                    // zero. An empty coefficient line skips this and ends up as seven zeros after
                    // the resize.
                    polyCo[0] = 2.5;
                }

                // Pad/keep length 7 to match ThermoFAST's CustomComponent expectations (A..G indices 0..6).
                if (polyCo.Length != 7)
                {
                    // A shorter array is padded with zeros and a longer one is cut to its first
                    // seven entries. For example, four coefficients become [a, b, c, d, 0, 0, 0].
                    Array.Resize(ref polyCo, 7);
                }

                // Skip enthalpy correction line.
                idx++;

                result[name] = new EosPropRecord
                {
                    Index = componentIndex,
                    Name = name,
                    CriticalTemperature = tc,
                    CriticalPressure = pcKpa,
                    AcentricFactor = acf,
                    MolarMass = mw,
                    PolynomialHeatCapacityCoefficients = polyCo
                };
            }

            return result;
        }

        /// <summary>
        /// Parses FrostDB.csv. After a header line, each row holds exactly 26 cells:
        /// {Name, Tt, DHm, Pt, Dv, DCpm, Tt1, DHm1, Pt1, Dv1, DCpm1, ..., Tt4, DHm4, Pt4, Dv4, DCpm4}.
        /// Temperatures are shifted by 273.15 and pressures scaled by 0.001.
        /// -32767 indicates missing data and is converted to NaN.
        /// </summary>
        private static Dictionary<string, FrostDbRecord> ParseFrostDb(string path)
        {
            var result = new Dictionary<string, FrostDbRecord>(StringComparer.OrdinalIgnoreCase);

            using (StreamReader sr = OpenSharedRead(path))
            {
                string header = sr.ReadLine();
                if (header == null) return result;

                string line;
                CultureInfo culture = CultureInfo.InvariantCulture;

                while ((line = sr.ReadLine()) != null)
                {
                    if (string.IsNullOrWhiteSpace(line)) continue;

                    string[] cells = line.Split(',');
                    // Rows that do not split into exactly 26 cells are skipped without a message.
                    // A name containing a comma would therefore drop the row.
                    if (cells.Length != 26)
                    {
                        continue;
                    }

                    var record = new FrostDbRecord
                    {
                        Tt = ParseDouble(cells[1], culture) + 273.15,
                        DHm = ParseDouble(cells[2], culture),
                        Pt = ParseDouble(cells[3], culture) * 0.001,
                        Dv = ParseDouble(cells[4], culture),
                        DCpm = ParseDouble(cells[5], culture),

                        // Transition point 1: T1, H1, P1, v1, Cp1
                        Tt1 = ParseDouble(cells[6], culture) + 273.15,
                        DHm1 = ParseDouble(cells[7], culture),
                        Pt1 = ParseDouble(cells[8], culture) * 0.001,
                        Dv1 = ParseDouble(cells[9], culture),
                        DCpm1 = ParseDouble(cells[10], culture),

                        // Transition point 2: T2, H2, P2, v2, Cp2
                        Tt2 = ParseDouble(cells[11], culture) + 273.15,
                        DHm2 = ParseDouble(cells[12], culture),
                        Pt2 = ParseDouble(cells[13], culture) * 0.001,
                        Dv2 = ParseDouble(cells[14], culture),
                        DCpm2 = ParseDouble(cells[15], culture),

                        // Transition point 3: T3, H3, P3, v3, Cp3
                        Tt3 = ParseDouble(cells[16], culture) + 273.15,
                        DHm3 = ParseDouble(cells[17], culture),
                        Pt3 = ParseDouble(cells[18], culture) * 0.001,
                        Dv3 = ParseDouble(cells[19], culture),
                        DCpm3 = ParseDouble(cells[20], culture),

                        // Transition point 4: T4, H4, P4, v4, Cp4
                        Tt4 = ParseDouble(cells[21], culture) + 273.15,
                        DHm4 = ParseDouble(cells[22], culture),
                        Pt4 = ParseDouble(cells[23], culture) * 0.001,
                        Dv4 = ParseDouble(cells[24], culture),
                        DCpm4 = ParseDouble(cells[25], culture)
                    };

                    // If DHm is present, missing Dv and DCpm are treated as 0.
                    if (!double.IsNaN(record.DHm))
                    {
                        // Dv and DCpm default to 0 only for the main transition, and only when DHm
                        // is present. The fields of transitions 1 to 4 can stay NaN.
                        if (double.IsNaN(record.Dv)) record.Dv = 0.0;
                        if (double.IsNaN(record.DCpm)) record.DCpm = 0.0;
                    }

                    // Key by first cell (component name); a later row with the same name replaces an earlier one.
                    string key = cells[0].Trim();
                    result[key] = record;
                }
            }

            return result;
        }

        /// <summary>
        /// Parses Frostin.txt: line 1 is the number of components; lines 2-5 are skipped;
        /// each subsequent line is "{Index} {Fraction} !{NameInComment}".
        /// </summary>
        private static List<CompositionRecord> ParseFrostIn(string path)
        {
            var result = new List<CompositionRecord>();
            using (StreamReader sr = OpenSharedRead(path))
            {
                CultureInfo culture = CultureInfo.InvariantCulture;

                string firstLine = sr.ReadLine();
                // The count limits how many lines after the skipped block are read. A shorter file
                // simply ends the loop, and no error is raised.
                int n = int.Parse(firstLine.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries)[0]);

                // Skip 4 lines.
                for (int i = 0; i < 4; i++) sr.ReadLine();

                for (int i = 0; i < n; i++)
                {
                    string line = sr.ReadLine();
                    if (line == null) break;

                    string[] splitComment = line.Split(new[] { '!' });
                    string body = splitComment[0].Trim();
                    string name = splitComment.Length > 1 ? splitComment[1].Trim() : string.Empty;

                    string[] parts = body.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                    // A line with fewer than two tokens before the '!' still uses up one of the n
                    // counted lines.
                    if (parts.Length < 2) continue;

                    int compIndex = int.Parse(parts[0]);
                    double fraction = double.Parse(parts[1], culture);

                    if (string.IsNullOrEmpty(name))
                    {
                        // Without a name after the '!', a placeholder name is built. Such a name
                        // will usually not match anything in the set, so the mixture import
                        // reports a missing component.
                        name = $"Component {compIndex}";
                    }

                    result.Add(new CompositionRecord { Index = compIndex, Name = name, Fraction = fraction });
                }
            }

            return result;
        }

        /// <summary>
        /// Parses eoskij_in.txt. Each line with at least four values before the '!' is read as a pair entry,
        /// where the third and fourth values are kij and kji; the two component names follow the '!'.
        /// Asymmetric values (kij != kji) are rejected. Symmetric values are added to the VLE and SFE cubic BIPs.
        /// </summary>
        private static bool TryParseEosKij(TFCalculator calculator, string path, CustomComponentSet componentSet)
        {
            CultureInfo culture = CultureInfo.InvariantCulture;

            // Only the VLE parameters are cleared before parsing, and the SFE parameters are not.
            componentSet.CubicBipVle.Clear();

            string[] lines = ReadAllLinesShared(path);
            foreach (string raw in lines)
            {
                if (string.IsNullOrWhiteSpace(raw)) continue;

                // Strip any comment portion (after an exclamation mark) which carries component names.
                var splitComment = raw.Split(new[] { '!' });
                string[] parts = splitComment[0].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length < 4) continue;

                double kij = double.Parse(parts[2], culture);

                double check = double.Parse(parts[3], culture);
                // The two values are compared exactly, with no tolerance. A single mismatch stops
                // the whole file, and any pairs already added stay in place.
                if (check != kij)
                {
                    calculator.Messages.Enqueue(new CopAsymmetricBips(path));
                    return false;
                }

                string[] names = splitComment.Length > 1
                    ? splitComment[1].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries)
                    : new string[0];

                // A pair needs two names after the '!'. The numeric indices in the first two
                // values are not used to find the components.
                if (names.Length < 2) continue;

                Component c1 = componentSet.FromName(names[0]);
                Component c2 = componentSet.FromName(names[1]);

                // A pair whose names are not both in the set is skipped without a message. The
                // same kij is stored for VLE and SFE, and the other three coefficients are zero.
                if (c1 != null && c2 != null)
                {
                    componentSet.CubicBipVle.Add(c1, c2, new BipCoefficients(kij, 0d, 0d, 0d));
                    componentSet.CubicBipSfe.Add(c1, c2, new BipCoefficients(kij, 0d, 0d, 0d));
                }
            }

            return true;
        }

        private static double ParseDouble(string s, CultureInfo culture)
        {
            double value;
            // NumberStyles.Any with the invariant culture also accepts thousands separators,
            // currency symbols and parentheses.
            if (double.TryParse(s, NumberStyles.Any, culture, out value))
            {
                const double MissingSentinel = -32767;
                // The missing-data marker is -32767, matched within 1e-6. Cells that cannot be
                // parsed, including empty ones, also become NaN.
                if (Math.Abs(value - MissingSentinel) < 1e-6) return double.NaN;
                return value;
            }
            return double.NaN;
        }

        private static StreamReader OpenSharedRead(string path)
        {
            // FileShare.ReadWrite lets the file be read while another program has it open for
            // writing.
            return new StreamReader(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite));
        }

        private static string[] ReadAllLinesShared(string path)
        {
            using (StreamReader sr = OpenSharedRead(path))
            {
                var lines = new List<string>();
                string line;
                while ((line = sr.ReadLine()) != null) lines.Add(line);
                return lines.ToArray();
            }
        }

        private class EosPropRecord
        {
            public int Index;
            public string Name;
            public double CriticalTemperature;
            public double CriticalPressure;
            public double AcentricFactor;
            public double MolarMass;
            public double[] PolynomialHeatCapacityCoefficients;
        }

        private class FrostDbRecord
        {
            // Main transition point
            public double Tt;
            public double DHm;
            public double Pt;
            public double Dv;
            public double DCpm;

            // First transition point (Tt1, DHm1, Pt1, Dv1, DCpm1)
            public double Tt1; public double DHm1; public double Pt1; public double Dv1; public double DCpm1;

            // Second transition point (Tt2, DHm2, Pt2, Dv2, DCpm2)
            public double Tt2; public double DHm2; public double Pt2; public double Dv2; public double DCpm2;

            // Third transition point (Tt3, DHm3, Pt3, Dv3, DCpm3)
            public double Tt3; public double DHm3; public double Pt3; public double Dv3; public double DCpm3;

            // Fourth transition point (Tt4, DHm4, Pt4, Dv4, DCpm4)
            public double Tt4; public double DHm4; public double Pt4; public double Dv4; public double DCpm4;
        }

        private class CompositionRecord
        {
            public int Index;
            public string Name;
            public double Fraction;
        }
    }
}
