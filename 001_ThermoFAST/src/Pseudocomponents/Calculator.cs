/*
 * The calculator behind the Pseudocomponent Editor and its batch, characterisation and PINA
 * windows. It holds the pseudocomponents as parallel arrays of fixed capacity, one slot per row,
 * which the windows read and write by index. It estimates the properties of each row from what
 * was given (molar mass and specific gravity, molar mass, or carbon number):
 * - a missing molar mass from the carbon number, M = 14 CN - 4, and a missing specific gravity
 *   from the molar mass by Soreide's (1989) correlation, SG = 0.2855 + 0.29 (M - 66)^0.13;
 * - the boiling point from M and SG by Soreide (1989), the critical temperature and pressure
 *   from Tb and SG by Kesler and Lee (1976), and the critical volume from M and SG by Riazi and
 *   Daubert (1987);
 * - the acentric factor from Tb, Tc and Pc by Lee and Kesler (1975) below Tb/Tc = 0.8, by Kesler
 *   and Lee (1976) above;
 * - for a solid-forming pseudocomponent, the melting point, enthalpy and heat capacity of fusion
 *   by Won (1986); the solid formation model named with it is applied by the calculation DLL.
 * It also adds batches, lumps rows into fewer pseudocomponents of about equal mass, and loads and
 * builds the saved PseudocomponentSet.
 */
using System;
using System.Globalization;
using System.Linq;
using ThermoFAST.Message;
using ThermoFAST.PureFluid;

namespace ThermoFAST.Pseudocomponents
{
    /// <summary>
    /// The pseudocomponents being edited and the estimation of their properties.
    /// </summary>
    public class Calculator
    {
        /// <summary>The number of slots in each array: the most pseudocomponents a set holds.</summary>
        internal const int Capacity = 50;

        /// <summary>What a row's properties are estimated from.</summary>
        private enum EstimationType
        {
            MolarMassAndSpecificGravity,
            MolarMass,
            CarbonNumber
        }

        private readonly TFCalculator controller;
        private readonly EstimationType[] estimationTypes = new EstimationType[Capacity];

        /// <summary>Mole fraction of each pseudocomponent.</summary>
        public double[] MoleFraction { get; } = new double[Capacity];
        /// <summary>Molar mass (g/mol).</summary>
        public double[] MolarMass { get; } = new double[Capacity];
        /// <summary>Specific gravity (60 °F / 60 °F).</summary>
        public double[] SpecificGravity { get; } = new double[Capacity];
        /// <summary>Single carbon number.</summary>
        public double[] CarbonNumber { get; } = new double[Capacity];
        /// <summary>Critical temperature (K).</summary>
        public double[] CriticalTemperature { get; } = new double[Capacity];
        /// <summary>Critical pressure (MPa).</summary>
        public double[] CriticalPressure { get; } = new double[Capacity];
        /// <summary>Acentric factor.</summary>
        public double[] AcentricFactor { get; } = new double[Capacity];
        /// <summary>Critical density (mol/m³).</summary>
        public double[] CriticalDensity { get; } = new double[Capacity];
        /// <summary>Normal boiling point (K).</summary>
        public double[] BoilingPoint { get; } = new double[Capacity];
        /// <summary>Melting point (K); zero for a pseudocomponent that forms no solid.</summary>
        public double[] MeltingPoint { get; } = new double[Capacity];
        /// <summary>Enthalpy of fusion (J/mol).</summary>
        public double[] EnthalpyOfFusion { get; } = new double[Capacity];
        /// <summary>Heat capacity of fusion (J/(mol K)).</summary>
        public double[] CpOfFusion { get; } = new double[Capacity];
        /// <summary>Volume of fusion (m³/mol).</summary>
        public double[] VolumeOfFusion { get; } = new double[Capacity];
        /// <summary>Paraffin mole fraction of the PINA split.</summary>
        public double[] ParaffinMoleFraction { get; } = new double[Capacity];
        /// <summary>Isoparaffin mole fraction of the PINA split.</summary>
        public double[] IsoParaffinMoleFraction { get; } = new double[Capacity];
        /// <summary>Naphthene mole fraction of the PINA split.</summary>
        public double[] NaphtheneMoleFraction { get; } = new double[Capacity];
        /// <summary>Aromatic mole fraction of the PINA split.</summary>
        public double[] AromaticMoleFraction { get; } = new double[Capacity];
        /// <summary>Name of each pseudocomponent.</summary>
        public string[] ComponentNames { get; } = new string[Capacity];
        /// <summary>Name of each pseudocomponent's <see cref="PseudocomponentType"/>.</summary>
        public string[] ComponentType { get; } = new string[Capacity];
        /// <summary>Name of each pseudocomponent's <see cref="PureFluid.SolidFormationType"/>.</summary>
        public string[] SolidFormationName { get; } = new string[Capacity];

        /// <summary>The number of pseudocomponents: the slots in use, from the first.</summary>
        public int NumberPseudocomponents { get; set; }

        /// <summary>Whether the arrays hold estimated properties that may be copied.</summary>
        public bool OutputValid { get; set; }

        /// <summary>Whether the last batch was added.</summary>
        public bool BatchAdded { get; set; }

        /// <summary>Whether the characterisation window appended its rows.</summary>
        public bool CharacterisationAdded { get; set; }

        /// <summary>Whether the last lumping replaced rows by lumped pseudocomponents.</summary>
        public bool LumpOutputValid { get; set; }

        /// <summary>Whether the PINA window converted the rows to defined components.</summary>
        public bool ConvertedToDefinedComposition { get; set; }

        /// <summary>
        /// Builds an empty calculator whose messages go to the controller's queue.
        /// </summary>
        public Calculator(TFCalculator controller)
        {
            this.controller = controller;
        }

        private double[][] Numbers => new[]
        {
            MoleFraction, MolarMass, SpecificGravity, CarbonNumber, CriticalTemperature, CriticalPressure,
            AcentricFactor, CriticalDensity, BoilingPoint, MeltingPoint, EnthalpyOfFusion, CpOfFusion,
            VolumeOfFusion, ParaffinMoleFraction, IsoParaffinMoleFraction, NaphtheneMoleFraction, AromaticMoleFraction
        };

        private string[][] Texts => new[] { ComponentNames, ComponentType, SolidFormationName };

        /// <summary>
        /// Empties every slot.
        /// </summary>
        public void Clear()
        {
            foreach (var values in Numbers) Array.Clear(values, 0, Capacity);
            foreach (var values in Texts) Array.Clear(values, 0, Capacity);
            NumberPseudocomponents = 0;
            OutputValid = false;
        }

        /// <summary>
        /// Replaces the rows by those of a saved set's file.
        /// </summary>
        public void Load(string path)
        {
            Clear();
            foreach (var component in PseudocomponentSet.Load(path).Items.Take(Capacity))
                SetRow(NumberPseudocomponents++, component);
            OutputValid = NumberPseudocomponents > 0;
        }

        /// <summary>
        /// The rows as an unnamed set, to be saved; a saved set takes its file's name.
        /// </summary>
        public PseudocomponentSet GetPseudocomponentSet()
        {
            var set = new PseudocomponentSet(string.Empty);
            for (int i = 0; i < NumberPseudocomponents; i++)
            {
                set.Add(new Pseudocomponent(set, ComponentNames[i], PseudocomponentType.FromName(ComponentType[i]) ?? PseudocomponentType.Normal,
                    MoleFraction[i], MolarMass[i], SpecificGravity[i], CarbonNumber[i], CriticalTemperature[i],
                    CriticalPressure[i], AcentricFactor[i], CriticalDensity[i], BoilingPoint[i], MeltingPoint[i],
                    EnthalpyOfFusion[i], CpOfFusion[i], VolumeOfFusion[i], SolidFormationName[i], ParaffinMoleFraction[i],
                    IsoParaffinMoleFraction[i], NaphtheneMoleFraction[i], AromaticMoleFraction[i]));
            }
            return set;
        }

        /// <summary>
        /// Removes the pseudocomponent of this name; the rows after it move up one slot.
        /// </summary>
        public void DeleteComponent(string name)
        {
            int index = Array.IndexOf(ComponentNames, name, 0, NumberPseudocomponents);
            if (index < 0) return;
            foreach (var values in Numbers) Array.Copy(values, index + 1, values, index, Capacity - index - 1);
            foreach (var values in Texts) Array.Copy(values, index + 1, values, index, Capacity - index - 1);
            Array.Copy(estimationTypes, index + 1, estimationTypes, index, Capacity - index - 1);
            ClearRow(Capacity - 1);
            NumberPseudocomponents--;
        }

        /// <summary>
        /// Takes the first count rows of the editor's inputs; the estimated properties are kept
        /// until Run replaces them.
        /// </summary>
        public void RetrieveInputProperties(int count, string[] names, double[] moleFractions, double[] molarMasses,
            double[] specificGravities, double[] carbonNumbers, string[] types, string[] solidFormationNames)
        {
            Array.Copy(names, ComponentNames, count);
            Array.Copy(moleFractions, MoleFraction, count);
            Array.Copy(molarMasses, MolarMass, count);
            Array.Copy(specificGravities, SpecificGravity, count);
            Array.Copy(carbonNumbers, CarbonNumber, count);
            Array.Copy(types, ComponentType, count);
            Array.Copy(solidFormationNames, SolidFormationName, count);
            NumberPseudocomponents = count;
        }

        /// <summary>
        /// Whether every row can be estimated: a unique name (else a message says so), a known
        /// type, a mole fraction not below zero, and a molar mass or carbon number.
        /// </summary>
        public bool IsValid()
        {
            for (int i = 0; i < NumberPseudocomponents; i++)
            {
                if (string.IsNullOrWhiteSpace(ComponentNames[i]))
                {
                    controller.Messages.Enqueue(new PseudocomponentNameRequired());
                    return false;
                }
                if (ComponentNames.Take(i).Contains(ComponentNames[i], StringComparer.OrdinalIgnoreCase))
                {
                    controller.Messages.Enqueue(new PseudocomponentDuplicateName());
                    return false;
                }
                if (PseudocomponentType.FromName(ComponentType[i]) == null || !(MoleFraction[i] >= 0)
                    || !(MolarMass[i] > 0 || CarbonNumber[i] > 0))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Chooses for each row what its properties are estimated from: molar mass and specific
        /// gravity, molar mass alone, or carbon number alone, by which of them were given.
        /// </summary>
        public void DesignateEstimationType()
        {
            for (int i = 0; i < NumberPseudocomponents; i++)
            {
                estimationTypes[i] = !(MolarMass[i] > 0) ? EstimationType.CarbonNumber
                    : SpecificGravity[i] > 0 ? EstimationType.MolarMassAndSpecificGravity : EstimationType.MolarMass;
            }
        }

        /// <summary>
        /// Estimates the properties of every row.
        /// </summary>
        public void Run()
        {
            for (int i = 0; i < NumberPseudocomponents; i++) Estimate(i);
            OutputValid = true;
        }

        /// <summary>
        /// Appends a batch of pseudocomponents of one type, named after the basis and value (C11,
        /// M150 …), and estimates their properties. A bad range or a name already used is refused
        /// with a message, and BatchAdded stays false.
        /// </summary>
        public void AddBatch(BatchBasis basis, PseudocomponentType type, double min, double max, double interval)
        {
            BatchAdded = false;
            string[] names = null;
            if (BatchBasis.TryCreateValues(min, max, interval, NumberPseudocomponents, out double[] values, out string error))
            {
                names = values.Select(value => basis.NamePrefix + value.ToString(CultureInfo.InvariantCulture)).ToArray();
                string taken = names.FirstOrDefault(name => ComponentNames.Take(NumberPseudocomponents).Contains(name, StringComparer.OrdinalIgnoreCase));
                if (taken != null)
                    error = $"A pseudocomponent named {taken} is already in the set.";
            }
            if (error != null)
            {
                controller.Messages.Enqueue(new PseudocomponentBatchInputError(error));
                return;
            }

            for (int k = 0; k < values.Length; k++)
            {
                int i = NumberPseudocomponents++;
                ClearRow(i);
                ComponentNames[i] = names[k];
                ComponentType[i] = (type ?? PseudocomponentType.Normal).Name;
                SolidFormationName[i] = SolidFormationType.Won.Name;
                if (basis == BatchBasis.CarbonNumber)
                {
                    CarbonNumber[i] = values[k];
                    estimationTypes[i] = EstimationType.CarbonNumber;
                }
                else
                {
                    MolarMass[i] = values[k];
                    estimationTypes[i] = EstimationType.MolarMass;
                }
                Estimate(i);
            }
            BatchAdded = true;
            OutputValid = true;
        }

        /// <summary>
        /// Keeps the rows up to highestCarbonNumber and lumps those above it, in their order, into
        /// at most numberLumped pseudocomponents of about equal mass, named after their first and
        /// last rows, with the given solid formation model; their properties are estimated from
        /// the lumped molar mass and specific gravity. A row without a carbon number takes it from
        /// its molar mass.
        /// </summary>
        public void RunLump(int highestCarbonNumber, int numberLumped, string solidFormationType)
        {
            LumpOutputValid = false;
            var rows = GetPseudocomponentSet().Items;
            var lumped = rows.Where(c => (c.SingleCarbonNumber > 0 ? c.SingleCarbonNumber : Math.Round((c.MolarMass + 4) / 14))
                > highestCarbonNumber).ToList();
            if (numberLumped < 1 || lumped.Count == 0)
            {
                controller.Messages.Enqueue(new PseudocomponentError());
                return;
            }

            // Each row joins the group that holds the middle of its share of the lumped mass.
            double totalMass = lumped.Sum(c => c.MoleFraction * c.MolarMass), cumulative = 0;
            var groups = lumped.GroupBy(c =>
            {
                double mass = c.MoleFraction * c.MolarMass;
                cumulative += mass;
                return totalMass > 0 ? Math.Min(numberLumped - 1, (int)(numberLumped * (cumulative - mass / 2) / totalMass)) : 0;
            }).ToList();

            Clear();
            foreach (var component in rows.Except(lumped))
                SetRow(NumberPseudocomponents++, component);
            foreach (var group in groups)
            {
                var members = group.ToList();
                double moles = members.Sum(c => c.MoleFraction);
                Func<Pseudocomponent, double> weight = c => moles > 0 ? c.MoleFraction / moles : 1.0 / members.Count;
                double molarMass = members.Sum(c => weight(c) * c.MolarMass);
                bool gravities = members.All(c => c.SpecificGravity > 0);
                int i = NumberPseudocomponents++;
                ComponentNames[i] = members.Count == 1 ? members[0].Name : members[0].Name + "-" + members[members.Count - 1].Name;
                ComponentType[i] = (members.Any(c => c.Type == PseudocomponentType.Solid) ? PseudocomponentType.Solid : PseudocomponentType.Normal).Name;
                SolidFormationName[i] = solidFormationType;
                MoleFraction[i] = moles;
                MolarMass[i] = molarMass;
                // Volumes add: SG is the mass over the sum of the volumes.
                SpecificGravity[i] = gravities ? molarMass / members.Sum(c => weight(c) * c.MolarMass / c.SpecificGravity) : 0;
                ParaffinMoleFraction[i] = members.Sum(c => weight(c) * c.ParaffinMoleFraction);
                IsoParaffinMoleFraction[i] = members.Sum(c => weight(c) * c.IsoParaffinMoleFraction);
                NaphtheneMoleFraction[i] = members.Sum(c => weight(c) * c.NaphtheneMoleFraction);
                AromaticMoleFraction[i] = members.Sum(c => weight(c) * c.AromaticMoleFraction);
                estimationTypes[i] = gravities ? EstimationType.MolarMassAndSpecificGravity : EstimationType.MolarMass;
                Estimate(i);
            }
            LumpOutputValid = true;
            OutputValid = true;
        }

        /// <summary>Fills slot i from a pseudocomponent.</summary>
        private void SetRow(int i, Pseudocomponent c)
        {
            ComponentNames[i] = c.Name;
            ComponentType[i] = c.Type.Name;
            SolidFormationName[i] = c.SolidFormationName;
            MoleFraction[i] = c.MoleFraction;
            MolarMass[i] = c.MolarMass;
            SpecificGravity[i] = c.SpecificGravity;
            CarbonNumber[i] = c.SingleCarbonNumber;
            CriticalTemperature[i] = c.CriticalTemperature;
            CriticalPressure[i] = c.CriticalPressure;
            AcentricFactor[i] = c.AcentricFactor;
            CriticalDensity[i] = c.CriticalDensity;
            BoilingPoint[i] = c.BoilingPoint;
            MeltingPoint[i] = c.MeltingPoint;
            EnthalpyOfFusion[i] = c.EnthalpyOfFusion;
            CpOfFusion[i] = c.DeltaCpOfFusion;
            VolumeOfFusion[i] = c.DeltaVOfFusion;
            ParaffinMoleFraction[i] = c.ParaffinMoleFraction;
            IsoParaffinMoleFraction[i] = c.IsoParaffinMoleFraction;
            NaphtheneMoleFraction[i] = c.NaphtheneMoleFraction;
            AromaticMoleFraction[i] = c.AromaticMoleFraction;
            estimationTypes[i] = EstimationType.MolarMassAndSpecificGravity;
        }

        /// <summary>Empties slot i.</summary>
        private void ClearRow(int i)
        {
            foreach (var values in Numbers) values[i] = 0;
            foreach (var values in Texts) values[i] = null;
        }

        /// <summary>Estimates the properties of row i by its estimation type (see the file header).</summary>
        private void Estimate(int i)
        {
            if (estimationTypes[i] == EstimationType.CarbonNumber)
                MolarMass[i] = 14 * CarbonNumber[i] - 4;
            if (estimationTypes[i] != EstimationType.MolarMassAndSpecificGravity)
                SpecificGravity[i] = 0.2855 + 0.29 * Math.Pow(Math.Max(MolarMass[i] - 66, 0), 0.13);
            if (!(CarbonNumber[i] > 0))
                CarbonNumber[i] = (MolarMass[i] + 4) / 14;

            // In field units: °R, psia, ft³/lb.
            double m = MolarMass[i], sg = SpecificGravity[i];
            double tb = 1928.3 - 1.695e5 * Math.Pow(m, -0.03522) * Math.Pow(sg, 3.266) * Math.Exp(-4.922e-3 * m - 4.7685 * sg + 3.462e-3 * m * sg);
            double tc = 341.7 + 811 * sg + (0.4244 + 0.1174 * sg) * tb + (0.4669 - 3.2623 * sg) * 1e5 / tb;
            double pc = Math.Exp(8.3634 - 0.0566 / sg - (0.24244 + 2.2898 / sg + 0.11857 / (sg * sg)) * 1e-3 * tb
                + (1.4685 + 3.648 / sg + 0.47227 / (sg * sg)) * 1e-7 * tb * tb - (0.42019 + 1.6977 / (sg * sg)) * 1e-10 * tb * tb * tb);
            double vc = 1.206e-2 * Math.Pow(m, 0.20378) * Math.Pow(sg, -1.3036) * Math.Exp(-2.657e-3 * m + 0.5287 * sg + 2.6012e-3 * m * sg);
            double tbr = tb / tc, watson = Math.Pow(tb, 1.0 / 3.0) / sg;

            BoilingPoint[i] = tb / 1.8;
            CriticalTemperature[i] = tc / 1.8;
            CriticalPressure[i] = pc * 6.894757e-3;
            CriticalDensity[i] = 1 / (vc * 0.0624279606 * m / 1000);
            AcentricFactor[i] = tbr <= 0.8
                ? (-Math.Log(pc / 14.696) - 5.92714 + 6.09648 / tbr + 1.28862 * Math.Log(tbr) - 0.169347 * Math.Pow(tbr, 6))
                  / (15.2518 - 15.6875 / tbr - 13.4721 * Math.Log(tbr) + 0.43577 * Math.Pow(tbr, 6))
                : -7.904 + 0.1352 * watson - 0.007465 * watson * watson + 8.359 * tbr + (1.408 - 0.01063 * watson) / tbr;

            // Won (1986), in cal/mol converted to J/mol; his model takes no volume of fusion.
            bool solid = PseudocomponentType.FromName(ComponentType[i]) == PseudocomponentType.Solid;
            double tm = 374.5 + 0.02617 * m - 20172 / m;
            MeltingPoint[i] = solid ? tm : 0;
            EnthalpyOfFusion[i] = solid ? 4.184 * 0.1426 * m * tm : 0;
            CpOfFusion[i] = solid ? 4.184 * (0.3033 * m - 4.635e-4 * m * tm) : 0;
            VolumeOfFusion[i] = 0;
        }
    }
}
