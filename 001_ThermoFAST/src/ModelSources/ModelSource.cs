/*
 * Where a model or a parameter comes from: a source key, the citation, a link and a short label,
 * and the rows the model sources window groups (a mixture setting, a component, a component pair).
 * SourceCatalogue finds a source by key in the small table shipped with the library
 * (Sources.tsv, embedded: key, short label, link, citation, tab-separated).
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ThermoFAST.ModelSources
{
    /// <summary>
    /// A literature source of a model or of its parameters.
    /// </summary>
    public class ModelSource
    {
        /// <summary>The key of the source (e.g. "2024-MAY-MAY-0").</summary>
        public string SourceKey { get; }

        /// <summary>The full citation; blank when none is known.</summary>
        public string Citation { get; }

        /// <summary>A link to the source; may be blank.</summary>
        public string Url { get; }

        /// <summary>The short label of the source (author and year); may be blank.</summary>
        public string JessId { get; }

        /// <summary>The link text: the short label, or the key when there is none.</summary>
        public string SourceLabel => string.IsNullOrWhiteSpace(JessId) ? SourceKey : JessId;

        /// <summary>Whether there is a citation to show.</summary>
        public bool HasCitation => !string.IsNullOrWhiteSpace(Citation);

        public ModelSource(string sourceKey, string citation, string url, string jessId)
        {
            SourceKey = sourceKey;
            Citation = citation;
            Url = url;
            JessId = jessId;
        }

        public override string ToString() => SourceLabel;
    }

    /// <summary>A source of a mixture-wide setting (a model choice).</summary>
    public class MixtureModelSource : ModelSource
    {
        public string Property { get; }
        public string Value { get; }

        public MixtureModelSource(string property, string value, ModelSource source)
            : base(source.SourceKey, source.Citation, source.Url, source.JessId)
        {
            Property = property;
            Value = value;
        }
    }

    /// <summary>A source of one component's parameters.</summary>
    public class ComponentModelSource : ModelSource
    {
        public string Component { get; }

        public ComponentModelSource(string component, ModelSource source)
            : base(source.SourceKey, source.Citation, source.Url, source.JessId)
        {
            Component = component;
        }
    }

    /// <summary>A source of one component pair's parameters.</summary>
    public class BinaryModelSource : ModelSource
    {
        public string Component1 { get; }
        public string Component2 { get; }

        public BinaryModelSource(string component1, string component2, ModelSource source)
            : base(source.SourceKey, source.Citation, source.Url, source.JessId)
        {
            Component1 = component1;
            Component2 = component2;
        }
    }

    /// <summary>
    /// The source rows of one kind, with the table text the Copy button puts on the clipboard.
    /// </summary>
    public class ModelSourceList<T> where T : ModelSource
    {
        private readonly string[] header;
        private readonly Func<T, string[]> cells;

        public List<T> Items { get; } = new List<T>();

        public ModelSourceList(string[] header, Func<T, string[]> cells)
        {
            this.header = header;
            this.cells = cells;
        }

        /// <summary>Tab-separated rows under a header, the source label last.</summary>
        public override string ToString() => string.Join("\n", new[] { string.Join("\t", header.Concat(new[] { "Source" })) }
            .Concat(Items.Select(row => string.Join("\t", cells(row).Concat(new[] { row.SourceLabel })))));
    }

    /// <summary>
    /// The sources shipped with the library.
    /// </summary>
    public static class SourceCatalogue
    {
        private static readonly Lazy<Dictionary<string, ModelSource>> sources = new Lazy<Dictionary<string, ModelSource>>(Load);

        /// <summary>The source with the given key, or null.</summary>
        public static ModelSource Find(string key)
            => key != null && sources.Value.TryGetValue(key, out var source) ? source : null;

        private static Dictionary<string, ModelSource> Load()
        {
            using var stream = typeof(SourceCatalogue).Assembly.GetManifestResourceStream("ThermoFAST.ModelSources.Sources.tsv");
            using var reader = new StreamReader(stream);
            var result = new Dictionary<string, ModelSource>();
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                var cells = line.Split('\t');
                if (cells.Length == 4 && !line.StartsWith("#"))
                    result[cells[0]] = new ModelSource(cells[0], cells[3], cells[2], cells[1]);
            }
            return result;
        }
    }
}
