/*
 * The aqueous composition of an ion trio calculation, chosen either as electrolytes or as ions, each
 * with its molality (mol/kg water). One electrolyte, or one cation with one anion, makes a binary
 * solution; two electrolytes sharing one ion, or three ions of which one stands alone in its charge
 * sign, make a ternary one. The composition puts its ions in trio order for the calculation: the
 * first electrolyte's own ion, the ion the electrolytes share, the second electrolyte's own ion.
 * Each mode keeps its own rows; the selection mode decides which rows count.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;

namespace ThermoFAST.IonTrio
{
    /// <summary>
    /// The electrolytes or ions of an ion trio calculation and their molalities.
    /// </summary>
    public class Composition : INotifyPropertyChanged
    {
        /// <summary>Raised when a row is added or removed, a molality changes or the mode switches.</summary>
        public event EventHandler Changed;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>Electrolytes that may be chosen.</summary>
        public IReadOnlyList<Electrolyte.Electrolyte> AvailableElectrolytes => Electrolyte.Electrolyte.Items;

        /// <summary>Cations that may be chosen.</summary>
        public IEnumerable<Ion.Ion> AvailableCations => Ion.Ion.Items.Where(ion => ion.Charge > 0);

        /// <summary>Anions that may be chosen.</summary>
        public IEnumerable<Ion.Ion> AvailableAnions => Ion.Ion.Items.Where(ion => ion.Charge < 0);

        /// <summary>The chosen electrolytes (at most two, sharing one ion).</summary>
        public ObservableCollection<CompositionRow> Electrolytes { get; } = new ObservableCollection<CompositionRow>();

        /// <summary>The chosen ions (at most three, with both charge signs).</summary>
        public ObservableCollection<CompositionRow> Ions { get; } = new ObservableCollection<CompositionRow>();

        /// <summary>True when ions are chosen, false when electrolytes are.</summary>
        public bool IsIonMode { get; private set; }

        /// <summary>True when electrolytes are chosen.</summary>
        public bool IsElectrolyteMode => !IsIonMode;

        /// <summary>True for three ions (two electrolytes).</summary>
        public bool IsTernary => IsIonMode ? Ions.Count == 3 : Electrolytes.Count == 2;

        /// <summary>
        /// True when the rows of the current mode make a binary or ternary solution with positive
        /// molalities; chosen ions must also be electrically neutral.
        /// </summary>
        public bool IsComplete
        {
            get
            {
                var rows = IsIonMode ? Ions : Electrolytes;
                if (rows.Count == 0 || rows.Any(row => !(row.Molality > 0)) || TrioIons.Count < 2)
                    return false;
                if (!IsIonMode)
                    return true;
                double charge = Ions.Sum(row => row.Ion.Charge * row.Molality);
                return Math.Abs(charge) <= 1e-9 * Ions.Sum(row => Math.Abs(row.Ion.Charge) * row.Molality);
            }
        }

        /// <summary>Switches between choosing electrolytes and choosing ions.</summary>
        public void ToggleSelectionMode()
        {
            IsIonMode = !IsIonMode;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsIonMode)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsElectrolyteMode)));
            Changed?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Adds an electrolyte at 1 mol/kg; ignored in ion mode, when already chosen, or when it
        /// would not share exactly one ion with the electrolyte already chosen.
        /// </summary>
        public void AddElectrolyte(Electrolyte.Electrolyte electrolyte)
        {
            if (IsIonMode || Electrolytes.Count == 2 || Electrolytes.Any(row => row.Electrolyte == electrolyte))
                return;
            var chosen = Electrolytes.FirstOrDefault()?.Electrolyte;
            if (chosen != null && (chosen.CationId == electrolyte.CationId) == (chosen.AnionId == electrolyte.AnionId))
                return;
            Add(Electrolytes, new CompositionRow(electrolyte.Name, OnChanged) { Electrolyte = electrolyte });
        }

        /// <summary>
        /// Adds an ion at 1 mol/kg; ignored in electrolyte mode, when already chosen, or when the
        /// ions would no longer make a pair or a trio.
        /// </summary>
        public void AddIon(Ion.Ion ion)
        {
            var ions = Ions.Select(row => row.Ion).Append(ion).ToList();
            int cations = ions.Count(item => item.Charge > 0), anions = ions.Count - cations;
            if (!IsIonMode || Ions.Any(row => row.Ion == ion) || cations > 2 || anions > 2 || ions.Count > 3)
                return;
            Add(Ions, new CompositionRow(ion.Name, OnChanged) { Ion = ion });
        }

        /// <summary>Removes a chosen electrolyte or ion.</summary>
        public void Remove(CompositionRow row)
        {
            if (Electrolytes.Remove(row) || Ions.Remove(row))
                OnChanged();
        }

        /// <summary>
        /// The chosen ions in trio order, or fewer than two when they make no pair or trio yet.
        /// </summary>
        internal IReadOnlyList<Ion.Ion> TrioIons => Trio().Select(item => item.Ion).ToList();

        /// <summary>The molalities of TrioIons.</summary>
        internal double[] TrioMolalities => Trio().Select(item => item.Molality).ToArray();

        /// <summary>Symbols of the electrolytes of the trio: ions 1 and 2, and ions 3 and 2.</summary>
        internal string ElectrolyteSymbol(int index)
        {
            if (!IsIonMode)
                return Electrolytes.Count >= index ? Electrolytes[index - 1].Electrolyte.UnicodeSymbol : "";
            var ions = TrioIons;
            if (ions.Count <= index)
                return "";
            var own = ions[2 * index - 2];
            var cation = own.Charge > 0 ? own : ions[1];
            var anion = own.Charge > 0 ? ions[1] : own;
            return Electrolyte.Electrolyte.Items.FirstOrDefault(item => item.CationId == cation.Id && item.AnionId == anion.Id)?.UnicodeSymbol
                ?? cation.Formula + anion.Formula;
        }

        /// <summary>
        /// The ions in trio order with their molalities. An electrolyte gives each of its ions its
        /// count times its own molality; the shared ion sums both.
        /// </summary>
        private List<(Ion.Ion Ion, double Molality)> Trio()
        {
            var trio = new List<(Ion.Ion Ion, double Molality)>();
            if (IsIonMode)
            {
                var cations = Ions.Where(row => row.Ion.Charge > 0).ToList();
                var anions = Ions.Where(row => row.Ion.Charge < 0).ToList();
                if (cations.Count == 0 || anions.Count == 0)
                    return trio;
                var shared = cations.Count == 1 ? cations[0] : anions[0];
                var own = cations.Count == 1 ? anions : cations;
                trio.Add((own[0].Ion, own[0].Molality));
                trio.Add((shared.Ion, shared.Molality));
                if (own.Count == 2)
                    trio.Add((own[1].Ion, own[1].Molality));
                return trio;
            }

            if (Electrolytes.Count == 0)
                return trio;
            var first = Electrolytes[0].Electrolyte;
            double m1 = Electrolytes[0].Molality;
            if (Electrolytes.Count == 1)
            {
                trio.Add((IonOf(first.CationId), first.CationCount * m1));
                trio.Add((IonOf(first.AnionId), first.AnionCount * m1));
                return trio;
            }

            var second = Electrolytes[1].Electrolyte;
            double m2 = Electrolytes[1].Molality;
            bool cationShared = first.CationId == second.CationId;
            trio.Add(cationShared ? (IonOf(first.AnionId), first.AnionCount * m1) : (IonOf(first.CationId), first.CationCount * m1));
            trio.Add(cationShared
                ? (IonOf(first.CationId), first.CationCount * m1 + second.CationCount * m2)
                : (IonOf(first.AnionId), first.AnionCount * m1 + second.AnionCount * m2));
            trio.Add(cationShared ? (IonOf(second.AnionId), second.AnionCount * m2) : (IonOf(second.CationId), second.CationCount * m2));
            return trio;
        }

        private static Ion.Ion IonOf(int id) => Ion.Ion.Items.First(ion => ion.Id == id);

        private void Add(ObservableCollection<CompositionRow> rows, CompositionRow row)
        {
            rows.Add(row);
            OnChanged();
        }

        private void OnChanged() => Changed?.Invoke(this, EventArgs.Empty);
    }

    /// <summary>
    /// A chosen electrolyte or ion and its molality.
    /// </summary>
    public class CompositionRow : INotifyPropertyChanged
    {
        private readonly Action changed;
        private double molality = 1;

        public event PropertyChangedEventHandler PropertyChanged;

        internal CompositionRow(string name, Action changed)
        {
            Name = name;
            this.changed = changed;
        }

        /// <summary>The electrolyte's or ion's name.</summary>
        public string Name { get; }

        /// <summary>The electrolyte, in electrolyte mode.</summary>
        public Electrolyte.Electrolyte Electrolyte { get; internal set; }

        /// <summary>The ion, in ion mode.</summary>
        public Ion.Ion Ion { get; internal set; }

        /// <summary>Molality, mol/kg water.</summary>
        public double Molality
        {
            get => molality;
            set
            {
                if (value == molality) return;
                molality = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Molality)));
                changed();
            }
        }
    }
}
