/*
 * A fixed catalogue of the ions the electrolyte catalogue splits into. Each ion keeps the id and
 * symbol it has in Electrolyte.Items (cations 1-39, anions 40-69), so an ion found here names the
 * same species as an electrolyte's CationId/AnionId. Charge is per ion; composite ions (e.g.
 * "H+1_CO3-2", bicarbonate) carry the charge of the whole.
 */
using System.Collections.Generic;

namespace ThermoFAST.Ion
{
    /// <summary>
    /// One ion of the electrolyte catalogue.
    /// </summary>
    public class Ion
    {
        /// <summary>
        /// Every ion, ordered by id.
        /// </summary>
        public static IReadOnlyList<Ion> Items { get; } = new[]
        {
            new Ion(1, "Sodium", "Na+1", "Na", 1),
            new Ion(2, "Potassium", "K+1", "K", 1),
            new Ion(3, "Calcium", "Ca+2", "Ca", 2),
            new Ion(4, "Magnesium", "Mg+2", "Mg", 2),
            new Ion(5, "Ammonium", "H+1_NH3", "NH4", 1),
            new Ion(6, "Hydrogen", "H+1", "H", 1),
            new Ion(7, "Lithium", "Li+1", "Li", 1),
            new Ion(8, "Iron(II)", "Fe+2", "Fe", 2),
            new Ion(9, "Iron(III)", "Fe+3", "Fe", 3),
            new Ion(10, "Aluminium", "Al+3", "Al", 3),
            new Ion(11, "Copper(II)", "Cu+2", "Cu", 2),
            new Ion(12, "Zinc", "Zn+2", "Zn", 2),
            new Ion(13, "Barium", "Ba+2", "Ba", 2),
            new Ion(14, "Beryllium", "Be+2", "Be", 2),
            new Ion(15, "Cadmium", "Cd+2", "Cd", 2),
            new Ion(16, "Cerium", "Ce+3", "Ce", 3),
            new Ion(17, "Cesium", "Cs+1", "Cs", 1),
            new Ion(18, "Chromium", "Cr+3", "Cr", 3),
            new Ion(19, "Cobalt(II)", "Co+2", "Co", 2),
            new Ion(20, "Europium", "Eu+3", "Eu", 3),
            new Ion(21, "Gadolinium", "Gd+3", "Gd", 3),
            new Ion(22, "Lanthanum", "La+3", "La", 3),
            new Ion(23, "Lead", "Pb+2", "Pb", 2),
            new Ion(24, "Manganese", "Mn+2", "Mn", 2),
            new Ion(25, "Neodymium", "Nd+3", "Nd", 3),
            new Ion(26, "Nickel", "Ni+2", "Ni", 2),
            new Ion(27, "Praseodymium", "Pr+3", "Pr", 3),
            new Ion(28, "Rubidium", "Rb+1", "Rb", 1),
            new Ion(29, "Samarium", "Sm+3", "Sm", 3),
            new Ion(30, "Scandium", "Sc+3", "Sc", 3),
            new Ion(31, "Silver", "Ag+1", "Ag", 1),
            new Ion(32, "Strontium", "Sr+2", "Sr", 2),
            new Ion(33, "Tetrabutylammonium", "Bu4N+1", "(C4H9)4N", 1),
            new Ion(34, "Tetrabutylphosphonium", "Bu4P+1", "(C4H9)4P", 1),
            new Ion(35, "Tetraethylammonium", "Et4N+1", "(C2H5)4N", 1),
            new Ion(36, "Tetramethylammonium", "Me4N+1", "(CH3)4N", 1),
            new Ion(37, "Thallium", "Tl+1", "Tl", 1),
            new Ion(38, "Uranyl", "UO2+2", "UO2", 2),
            new Ion(39, "Yttrium", "Y+3", "Y", 3),
            new Ion(40, "Chloride", "Cl-1", "Cl", -1),
            new Ion(41, "Sulfate", "SO4-2", "SO4", -2),
            new Ion(42, "Bicarbonate", "H+1_CO3-2", "HCO3", -1),
            new Ion(43, "Carbonate", "CO3-2", "CO3", -2),
            new Ion(44, "Hydroxide", "OH-1", "OH", -1),
            new Ion(45, "Nitrate", "NO3-1", "NO3", -1),
            new Ion(46, "Dihydrogen Phosphate", "H+1(2)_PO4-3", "H2PO4", -1),
            new Ion(47, "Hydrogen Phosphate", "H+1_PO4-3", "HPO4", -2),
            new Ion(48, "Phosphate", "PO4-3", "PO4", -3),
            new Ion(49, "Acetate", "Acetic-1", "CH3COO", -1),
            new Ion(50, "Bromide", "Br-1", "Br", -1),
            new Ion(51, "Nitrite", "NO2-1", "NO2", -1),
            new Ion(52, "Fluoride", "F-1", "F", -1),
            new Ion(53, "Thiosulfate", "S2O3-2", "S2O3", -2),
            new Ion(54, "Sulfite", "SO3-2", "SO3", -2),
            new Ion(55, "Benzoate", "Benzoic-1", "C6H5COO", -1),
            new Ion(56, "Bromate", "BrO3-1", "BrO3", -1),
            new Ion(57, "Chlorate", "ClO3-1", "ClO3", -1),
            new Ion(58, "Chromate", "CrO4-2", "CrO4", -2),
            new Ion(59, "Dichromate", "Cr2O7-2", "Cr2O7", -2),
            new Ion(60, "Ferricyanide", "Fe+3_CN-1(6)", "Fe(CN)6", -3),
            new Ion(61, "Ferrocyanide", "Fe+2_CN-1(6)", "Fe(CN)6", -4),
            new Ion(62, "Formate", "Formic-1", "HCOO", -1),
            new Ion(63, "Hydrogen Succinate", "H+1_Succinic-2", "HOOC(CH2)2COO", -1),
            new Ion(64, "Iodide", "I-1", "I", -1),
            new Ion(65, "Perchlorate", "ClO4-1", "ClO4", -1),
            new Ion(66, "Propanoate", "Propanoic-1", "C2H5COO", -1),
            new Ion(67, "Succinate", "Succinic-2", "(CH2)2(COO)2", -2),
            new Ion(68, "Thiocyanate", "SCN-1", "SCN", -1),
            new Ion(69, "Triflate", "CF3SO3-1", "CF3SO3", -1),
        };

        /// <summary>The id shared with Electrolyte's CationId/AnionId.</summary>
        public int Id { get; }

        /// <summary>The ion's name, e.g. "Sodium".</summary>
        public string Name { get; }

        /// <summary>The symbol Electrolyte uses, e.g. "Na+1".</summary>
        public string Symbol { get; }

        /// <summary>The chemical formula without the charge, e.g. "SO4".</summary>
        public string Formula { get; }

        /// <summary>The charge in units of the elementary charge.</summary>
        public int Charge { get; }

        /// <summary>
        /// Internal, so ions come only from the fixed Items catalogue; the arguments are stored
        /// unchanged, with no check of uniqueness or sign.
        /// </summary>
        internal Ion(int id, string name, string symbol, string formula, int charge)
        {
            // Ids must match the electrolytes' CationId and AnionId: the inhibitor calculator
            // finds a charge with First(ion => ion.Id == id), which throws when no ion has the id
            // and takes the earlier one if two share it.
            Id = id;
            Name = name;
            // The symbol is what the ion trio calculator shows for its first, second and third
            // ions, e.g. "Na+1" for id 1.
            Symbol = symbol;
            // Formulas are not unique, so they cannot serve as a key: ids 8 and 9 both give "Fe",
            // and ids 60 and 61 both give "Fe(CN)6"; only Id and Symbol tell them apart.
            Formula = formula;
            // Signed, negative for anions. Ionic strength is built from it as half the sum of
            // molality times charge squared, so Ca+2 at 0.5 mol/kg adds 0.5 × 0.5 × 4 = 1 mol/kg;
            // the inhibitor calculator passes these charges to the DLL beside the ion molalities.
            Charge = charge;
        }

        /// <summary>
        /// An ion turned to text shows its name, e.g. "Sodium", not its symbol.
        /// </summary>
        public override string ToString() => Name;
    }
}
