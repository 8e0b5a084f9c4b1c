/*
 * Holds a fixed catalog of 210 electrolytes, each record carrying its name, synonyms, CAS number
 * string, plain and display formulas, molar mass, and the symbol, id and count of its one cation
 * and one anion. The static list is built once, when the type is first used. Two case-insensitive
 * dictionaries are then built from it, one keyed on Name and one keyed on Symbol. FromName and
 * FromSymbol read those dictionaries and return the same shared instances held in the list, or
 * null when nothing matches. Every property is get-only and set only by the constructor, so
 * records do not change after construction.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.Electrolyte
{
    /// <summary>
    /// In the shown list, each record's Id equals its position plus one, so the entry with Id 135
    /// sits at Items[134]. Ion ids come from two ranges that do not overlap: 1 to 38 for cations
    /// and 39 to 68 for anions. For example, sodium chloride has cation "Na+1" with id 26 and anion
    /// "Cl-1" with id 43. Items is declared above ByName and BySymbol, and that order matters
    /// because static initializers run in textual order.
    /// </summary>
    public class Electrolyte
    {
        /// <summary>
        /// The catalog of all available electrolytes.
        /// </summary>
        public static IReadOnlyList<Electrolyte> Items { get; } = new Electrolyte[]
        {
            new(1, "Silver Perchlorate", ["silver perchlorate"], "7783-93-9", "AgClO4", "AgClO₄", 207.319, "Ag+1/ClO4-1", "Ag+1", 1, 1, "ClO4-1", 39, 1),
            new(2, "Silver Nitrate", ["silver nitrate"], "7761-88-8", "AgNO3", "AgNO₃", 169.873, "Ag+1/NO3-1", "Ag+1", 1, 1, "NO3-1", 40, 1),
            new(3, "Aluminium Nitrate", ["aluminium nitrate"], "13473-90-0", "Al(NO3)3", "Al(NO₃)₃", 212.997, "Al+3/NO3-1", "Al+3", 2, 1, "NO3-1", 40, 3),
            new(4, "Barium Acetate", ["barium acetate"], "543-80-6", "Ba(CH3COO)2", "Ba(CH₃COO)₂", 255.420, "Ba+2/Acetic-1", "Ba+2", 3, 1, "Acetic-1", 41, 2),
            new(5, "Barium Bromide", ["barium bromide"], "10553-31-8", "BaBr2", "BaBr₂", 297.138, "Ba+2/Br-1", "Ba+2", 3, 1, "Br-1", 42, 2),
            new(6, "Barium Chloride", ["barium chloride"], "10361-37-2", "BaCl2", "BaCl₂", 208.236, "Ba+2/Cl-1", "Ba+2", 3, 1, "Cl-1", 43, 2),
            new(7, "Barium Perchlorate", ["barium perchlorate"], "13465-95-7", "Ba(ClO4)2", "Ba(ClO₄)₂", 336.232, "Ba+2/ClO4-1", "Ba+2", 3, 1, "ClO4-1", 39, 2),
            new(8, "Barium Iodide", ["barium iodide"], "13718-50-8", "BaI2", "BaI₂", 391.140, "Ba+2/I-1", "Ba+2", 3, 1, "I-1", 44, 2),
            new(9, "Beryllium Chloride", ["beryllium chloride"], "7787-47-5", "BeCl2", "BeCl₂", 79.9182, "Be+2/Cl-1", "Be+2", 4, 1, "Cl-1", 43, 2),
            new(10, "Tetrabutylammonium Bromide", ["tetrabutylammonium bromide"], "1643-19-2", "(C4H9)4NBr", "(TBA)Br", 322.373, "Bu4N+1/Br-1", "Bu4N+1", 5, 1, "Br-1", 42, 1),
            new(11, "Tetrabutylammonium Chloride", ["tetrabutylammonium chloride"], "1112-67-0", "(C4H9)4NCl", "(TBA)Cl", 277.922, "Bu4N+1/Cl-1", "Bu4N+1", 5, 1, "Cl-1", 43, 1),
            new(12, "Tetrabutylammonium Fluoride", ["tetrabutylammonium fluoride"], "429-41-4", "(C4H9)4NF", "(TBA)F", 261.467, "Bu4N+1/F-1", "Bu4N+1", 5, 1, "F-1", 45, 1),
            new(13, "Calcium Bromide", ["calcium bromide"], "7789-41-5", "CaBr2", "CaBr₂", 199.888, "Ca+2/Br-1", "Ca+2", 6, 1, "Br-1", 42, 2),
            new(14, "Calcium Chloride", ["calcium chloride"], "10043-52-4", "CaCl2", "CaCl₂", 110.986, "Ca+2/Cl-1", "Ca+2", 6, 1, "Cl-1", 43, 2),
            new(15, "Calcium Perchlorate", ["calcium perchlorate"], "13477-36-6", "Ca(ClO4)2", "Ca(ClO₄)₂", 238.982, "Ca+2/ClO4-1", "Ca+2", 6, 1, "ClO4-1", 39, 2),
            new(16, "Calcium Iodide", ["calcium iodide"], "10102-68-8", "CaI2", "CaI₂", 293.890, "Ca+2/I-1", "Ca+2", 6, 1, "I-1", 44, 2),
            new(17, "Calcium Nitrate", ["calcium nitrate"], "10124-37-5", "Ca(NO3)2", "Ca(NO₃)₂", 164.090, "Ca+2/NO3-1", "Ca+2", 6, 1, "NO3-1", 40, 2),
            new(18, "Cadmium Perchlorate", ["cadmium perchlorate"], "13760-37-7", "Cd(ClO4)2", "Cd(ClO₄)₂", 311.312, "Cd+2/ClO4-1", "Cd+2", 7, 1, "ClO4-1", 39, 2),
            new(19, "Cadmium Nitrite", ["cadmium nitrite"], "7790-83-2", "Cd(NO2)2", "Cd(NO₂)₂", 204.420, "Cd+2/NO2-1", "Cd+2", 7, 1, "NO2-1", 46, 2),
            new(20, "Cadmium Nitrate", ["cadmium nitrate"], "10325-94-7", "Cd(NO3)2", "Cd(NO₃)₂", 236.420, "Cd+2/NO3-1", "Cd+2", 7, 1, "NO3-1", 40, 2),
            new(21, "Cerium Bromide", ["cerium bromide"], "14457-87-5", "CeBr3", "CeBr₃", 379.832, "Ce+3/Br-1", "Ce+3", 8, 1, "Br-1", 42, 3),
            new(22, "Cerium Chloride", ["cerium chloride"], "7790-86-5", "CeCl3", "CeCl₃", 246.479, "Ce+3/Cl-1", "Ce+3", 8, 1, "Cl-1", 43, 3),
            new(23, "Cerium Nitrate", ["cerium nitrate"], "10108-73-3", "Ce(NO3)3", "Ce(NO₃)₃", 326.135, "Ce+3/NO3-1", "Ce+3", 8, 1, "NO3-1", 40, 3),
            new(24, "Cobalt(II) Bromide", ["cobalt(ii) bromide"], "7789-43-7", "CoBr2", "CoBr₂", 218.741, "Co+2/Br-1", "Co+2", 9, 1, "Br-1", 42, 2),
            new(25, "Cobalt(II) Chloride", ["cobalt(ii) chloride"], "7646-79-9", "CoCl2", "CoCl₂", 129.839, "Co+2/Cl-1", "Co+2", 9, 1, "Cl-1", 43, 2),
            new(26, "Cobalt(II) Perchlorate", ["cobalt(ii) perchlorate"], "13455-31-7", "Co(ClO4)2", "Co(ClO₄)₂", 257.835, "Co+2/ClO4-1", "Co+2", 9, 1, "ClO4-1", 39, 2),
            new(27, "Cobalt(II) Iodide", ["cobalt(ii) iodide"], "15238-00-3", "CoI2", "CoI₂", 312.743, "Co+2/I-1", "Co+2", 9, 1, "I-1", 44, 2),
            new(28, "Cobalt(II) Nitrate", ["cobalt(ii) nitrate"], "10141-05-6", "Co(NO3)2", "Co(NO₃)₂", 182.943, "Co+2/NO3-1", "Co+2", 9, 1, "NO3-1", 40, 2),
            new(29, "Chromium Chloride", ["chromium chloride"], "10025-73-7", "CrCl3", "CrCl₃", 158.355, "Cr+3/Cl-1", "Cr+3", 10, 1, "Cl-1", 43, 3),
            new(30, "Chromium Nitrate", ["chromium nitrate"], "13548-38-4", "Cr(NO3)3", "Cr(NO₃)₃", 238.011, "Cr+3/NO3-1", "Cr+3", 10, 1, "NO3-1", 40, 3),
            new(31, "Cesium Acetate", ["cesium acetate"], "3396-11-0", "CsCH3COO", "CsCH₃COO", 191.950, "Cs+1/Acetic-1", "Cs+1", 11, 1, "Acetic-1", 41, 1),
            new(32, "Cesium Bromide", ["cesium bromide"], "7787-69-1", "CsBr", "CsBr", 212.809, "Cs+1/Br-1", "Cs+1", 11, 1, "Br-1", 42, 1),
            new(33, "Cesium Chloride", ["cesium chloride"], "7647-17-8", "CsCl", "CsCl", 168.358, "Cs+1/Cl-1", "Cs+1", 11, 1, "Cl-1", 43, 1),
            new(34, "Cesium Fluoride", ["cesium fluoride"], "13400-13-0", "CsF", "CsF", 151.903, "Cs+1/F-1", "Cs+1", 11, 1, "F-1", 45, 1),
            new(35, "Cesium Iodide", ["cesium iodide"], "7789-17-5", "CsI", "CsI", 259.81, "Cs+1/I-1", "Cs+1", 11, 1, "I-1", 44, 1),
            new(36, "Cesium Nitrite", ["cesium nitrite"], "13454-83-6", "CsNO2", "CsNO₂", 178.91, "Cs+1/NO2-1", "Cs+1", 11, 1, "NO2-1", 46, 1),
            new(37, "Cesium Nitrate", ["cesium nitrate"], "7789-18-6", "CsNO3", "CsNO₃", 194.910, "Cs+1/NO3-1", "Cs+1", 11, 1, "NO3-1", 40, 1),
            new(38, "Cesium Hydroxide", ["cesium hydroxide"], "21351-79-1", "CsOH", "CsOH", 149.912, "Cs+1/OH-1", "Cs+1", 11, 1, "OH-1", 47, 1),
            new(39, "Cesium Sulfate", ["cesium sulfate"], "10294-54-9", "Cs2SO4", "Cs₂SO₄", 361.868, "Cs+1/SO4-2", "Cs+1", 11, 2, "SO4-2", 48, 1),
            new(40, "Copper(II) Bromide", ["copper(ii) bromide"], "7789-45-9", "CuBr2", "CuBr₂", 223.354, "Cu+2/Br-1", "Cu+2", 12, 1, "Br-1", 42, 2),
            new(41, "Copper(II) Chloride", ["copper(ii) chloride"], " 7447-39-4 ", "CuCl2", "CuCl₂", 134.452, "Cu+2/Cl-1", "Cu+2", 12, 1, "Cl-1", 43, 2),
            new(42, "Copper(II) Perchlorate", ["copper(ii) perchlorate"], "13770-18-8", "Cu(ClO4)2", "Cu(ClO₄)₂", 262.448, "Cu+2/ClO4-1", "Cu+2", 12, 1, "ClO4-1", 39, 2),
            new(43, "Copper(II) Nitrate", ["copper(ii) nitrate"], "3251-23-8", "Cu(NO3)2", "Cu(NO₃)₂", 187.556, "Cu+2/NO3-1", "Cu+2", 12, 1, "NO3-1", 40, 2),
            new(44, "Copper(II) Sulfate", ["copper(ii) sulfate"], "7758-98-7", "CuSO4", "CuSO₄", 319.208, "Cu+2/SO4-2", "Cu+2", 12, 2, "SO4-2", 48, 2),
            new(45, "Tetraethylammonium Bromide", ["tetraethylammonium bromide"], "71-91-0", "(C2H5)4NBr", "(TEA)Br", 210.158, "Et4N+1/Br-1", "Et4N+1", 13, 1, "Br-1", 42, 1),
            new(46, "Tetraethylammonium Chloride", ["tetraethylammonium chloride"], "56-34-8", "(C2H5)4NCl", "(TEA)Cl", 165.707, "Et4N+1/Cl-1", "Et4N+1", 13, 1, "Cl-1", 43, 1),
            new(47, "Tetraethylammonium Fluoride", ["tetraethylammonium fluoride"], "665-46-3", "(C2H5)4NF", "(TEA)F", 149.252, "Et4N+1/F-1", "Et4N+1", 13, 1, "F-1", 45, 1),
            new(48, "Tetraethylammonium Iodide", ["tetraethylammonium iodide"], "68-05-3", "(C2H5)4NI", "(TEA)I", 257.159, "Et4N+1/I-1", "Et4N+1", 13, 1, "I-1", 44, 1),
            new(49, "Europium Bromide", ["europium bromide"], "13759-88-1", "EuBr3", "EuBr₃", 391.672, "Eu+3/Br-1", "Eu+3", 14, 1, "Br-1", 42, 3),
            new(50, "Europium Bromate", ["europium bromate"], "62667-63-4", "Eu(BrO3)3", "Eu(BrO₃)₃", 535.666, "Eu+3/BrO3-1", "Eu+3", 14, 1, "BrO3-1", 49, 3),
            new(51, "Europium Chloride", ["europium chloride"], "10025-76-0", "EuCl3", "EuCl₃", 258.319, "Eu+3/Cl-1", "Eu+3", 14, 1, "Cl-1", 43, 3),
            new(52, "Europium Nitrate", ["europium nitrate"], "10138-01-9", "Eu(NO3)3", "Eu(NO₃)₃", 337.975, "Eu+3/NO3-1", "Eu+3", 14, 1, "NO3-1", 40, 3),
            new(53, "Iron(II) Chloride", ["iron(ii) chloride"], "7758-94-3", "FeCl2", "FeCl₂", 126.753, "Fe+2/Cl-1", "Fe+2", 15, 1, "Cl-1", 43, 2),
            new(54, "Iron(III) Chloride", ["iron(iii) chloride"], "7705-08-0", "FeCl3", "FeCl₃", 162.206, "Fe+3/Cl-1", "Fe+3", 16, 1, "Cl-1", 43, 3),
            new(55, "Gadolinium Bromide", ["gadolinium bromide"], "13818-75-2", "GdBr3", "GdBr₃", 396.962, "Gd+3/Br-1", "Gd+3", 17, 1, "Br-1", 42, 3),
            new(56, "Gadolinium Bromate", ["gadolinium bromate"], "28958-27-2", "Gd(BrO3)3", "Gd(BrO₃)₃", 540.956, "Gd+3/BrO3-1", "Gd+3", 17, 1, "BrO3-1", 49, 3),
            new(57, "Gadolinium Chloride", ["gadolinium chloride"], "10138-52-0", "GdCl3", "GdCl₃", 263.609, "Gd+3/Cl-1", "Gd+3", 17, 1, "Cl-1", 43, 3),
            new(58, "Gadolinium Perchlorate", ["gadolinium perchlorate"], "14017-52-8", "Gd(ClO4)3", "Gd(ClO₄)₃", 455.603, "Gd+3/ClO4-1", "Gd+3", 17, 1, "ClO4-1", 39, 3),
            new(59, "Gadolinium Nitrate", ["gadolinium nitrate"], "10168-81-7", "Gd(NO3)3", "Gd(NO₃)₃", 343.265, "Gd+3/NO3-1", "Gd+3", 17, 1, "NO3-1", 40, 3),
            new(60, "Ammonium Bromide", ["ammonium bromide"], "12124-97-9", "NH4Br", "NH₄Br", 97.943, "H+1_NH3/Br-1", "H+1_NH3", 18, 1, "Br-1", 42, 1),
            new(61, "Ammonium Chloride", ["ammonium chloride"], "12125-02-9", "NH4Cl", "NH₄Cl", 53.492, "H+1_NH3/Cl-1", "H+1_NH3", 18, 1, "Cl-1", 43, 1),
            new(62, "Ammonium Perchlorate", ["ammonium perchlorate"], "7790-98-9", "NH4ClO4", "NH₄ClO₄", 117.490, "H+1_NH3/ClO4-1", "H+1_NH3", 18, 1, "ClO4-1", 39, 1),
            new(63, "Ammonium Hydrogen phosphate", ["ammonium hydrogen phosphate"], "7783-28-0", "(NH4)2HPO4", "(NH₄)₂HPO₄", 132.057, "H+1_NH3/H+1_PO4-3", "H+1_NH3", 18, 2, "H+1_PO4-3", 50, 1),
            new(64, "Ammonium Dihydrogen phosphate", ["ammonium dihydrogen phosphate"], "7722-76-1", "NH4H2PO4", "NH₄H₂PO₄", 115.026, "H+1_NH3/H+1(2)_PO4-3", "H+1_NH3", 18, 1, "H+1(2)_PO4-3", 51, 1),
            new(65, "Ammonium Iodide", ["ammonium iodide"], "12027-06-4", "NH4I", "NH₄I", 144.944, "H+1_NH3/I-1", "H+1_NH3", 18, 1, "I-1", 44, 1),
            new(66, "Ammonium Nitrate", ["ammonium nitrate"], "6484-52-2", "NH4NO3", "NH₄NO₃", 80.044, "H+1_NH3/NO3-1", "H+1_NH3", 18, 1, "NO3-1", 40, 1),
            new(67, "Ammonium Thiocyanate", ["ammonium thiocyanate"], "1762-95-4", "NH4SCN", "NH₄SCN", 76.117, "H+1_NH3/SCN-1", "H+1_NH3", 18, 1, "SCN-1", 52, 1),
            new(68, "Ammonium Sulfate", ["ammonium sulfate"], "7783-20-2", "(NH4)2SO4", "(NH₄)₂SO₄", 132.136, "H+1_NH3/SO4-2", "H+1_NH3", 18, 2, "SO4-2", 48, 1),
            new(69, "Hydrobromic Acid", ["hydrobromic acid"], "10035-10-6", "HBr", "HBr", 80.9119, "H+1/Br-1", "H+1", 19, 1, "Br-1", 42, 1),
            new(70, "Hydrochloric Acid", ["hydrochloric acid"], "7647-01-0", "HCl", "HCl", 36.4609, "H+1/Cl-1", "H+1", 19, 1, "Cl-1", 43, 1),
            new(71, "Perchloric Acid", ["perchloric acid"], "7601-90-3", "HClO4", "HClO₄", 100.4589, "H+1/ClO4-1", "H+1", 19, 1, "ClO4-1", 39, 1),
            new(72, "Hydroiodic Acid", ["hydroiodic acid"], "10034-85-2", "HI", "HI", 127.9129, "H+1/I-1", "H+1", 19, 1, "I-1", 44, 1),
            new(73, "Nitric Acid", ["nitric acid"], "7697-37-2", "HNO3", "HNO₃", 63.0129, "H+1/NO3-1", "H+1", 19, 1, "NO3-1", 40, 1),
            new(74, "Hydrogen Thiocyanate", ["hydrogen thiocyanate"], "463-56-9", "HSCN", "HSCN", 59.0859, "H+1/SCN-1", "H+1", 19, 1, "SCN-1", 52, 1),
            new(75, "Potassium Acetate", ["potassium acetate"], "127-08-2", "KCH3COO", "KCH₃COO", 98.143, "K+1/Acetic-1", "K+1", 20, 1, "Acetic-1", 41, 1),
            new(76, "Potassium Bromide", ["potassium bromide"], "7758-02-3", "KBr", "KBr", 119.002, "K+1/Br-1", "K+1", 20, 1, "Br-1", 42, 1),
            new(77, "Potassium Bromate", ["potassium bromate"], "7758-01-2", "KBrO3", "KBrO₃", 167.000, "K+1/BrO3-1", "K+1", 20, 1, "BrO3-1", 49, 1),
            new(78, "Potassium Carbonate", ["potassium carbonate"], "584-08-7", "K2CO3", "K₂CO₃", 138.205, "K+1/CO3-2", "K+1", 20, 2, "CO3-2", 53, 1),
            new(79, "Potassium Chloride", ["potassium chloride"], "7447-40-7", "KCl", "KCl", 74.551, "K+1/Cl-1", "K+1", 20, 1, "Cl-1", 43, 1),
            new(80, "Potassium Chlorate", ["potassium chlorate"], "3811-04-9", "KClO3", "KClO₃", 122.549, "K+1/ClO3-1", "K+1", 20, 1, "ClO3-1", 54, 1),
            new(81, "Potassium Perchlorate", ["potassium perchlorate"], "7778-74-7", "KClO4", "KClO₄", 138.549, "K+1/ClO4-1", "K+1", 20, 1, "ClO4-1", 39, 1),
            new(82, "Potassium Dichromate", ["potassium dichromate"], "7778-50-9", "K2Cr2O7", "K₂Cr₂O₇", 294.184, "K+1/Cr2O7-2", "K+1", 20, 2, "Cr2O7-2", 55, 1),
            new(83, "Potassium Chromate", ["potassium chromate"], "7789-00-6", "K2CrO4", "K₂CrO₄", 194.190, "K+1/CrO4-2", "K+1", 20, 2, "CrO4-2", 56, 1),
            new(84, "Potassium Fluoride", ["potassium fluoride"], "7789-23-3", "KF", "KF", 58.096, "K+1/F-1", "K+1", 20, 1, "F-1", 45, 1),
            new(85, "Potassium Ferrocyanide", ["potassium ferrocyanide"], "13943-58-3", "K4Fe(CN)6", "K₄Fe(CN)₆", 368.345, "K+1/Fe+2_CN-1(6)", "K+1", 20, 4, "Fe+2_CN-1(6)", 57, 1),
            new(86, "Potassium Ferricyanide", ["potassium ferricyanide"], "13746-66-2", "K3Fe(CN)6", "K₃Fe(CN)₆", 329.247, "K+1/Fe+3_CN-1(6)", "K+1", 20, 3, "Fe+3_CN-1(6)", 58, 1),
            new(87, "Potassium Formate", ["potassium formate"], "590-29-4", "KHCOO", "KHCOO", 84.116, "K+1/Formic-1", "K+1", 20, 1, "Formic-1", 59, 1),
            new(88, "Potassium Bicarbonate", ["potassium bicarbonate"], "298-14-6", "KHCO3", "KHCO₃", 100.115, "K+1/H+1_CO3-2", "K+1", 20, 1, "H+1_CO3-2", 60, 1),
            new(89, "Potassium Hydrogen phosphate", ["potassium hydrogen phosphate"], "7758-11-4", "K2HPO4", "K₂HPO₄", 174.175, "K+1/H+1_PO4-3", "K+1", 20, 2, "H+1_PO4-3", 50, 1),
            new(90, "Potassium Dihydrogen phosphate", ["potassium dihydrogen phosphate"], "7778-77-0", "KH2PO4", "KH₂PO₄", 136.085, "K+1/H+1(2)_PO4-3", "K+1", 20, 1, "H+1(2)_PO4-3", 51, 1),
            new(91, "Potassium Iodide", ["potassium iodide"], "7681-11-0", "KI", "KI", 166.003, "K+1/I-1", "K+1", 20, 1, "I-1", 44, 1),
            new(92, "Potassium Nitrite", ["potassium nitrite"], "7758-09-0", "KNO2", "KNO₂", 85.103, "K+1/NO2-1", "K+1", 20, 1, "NO2-1", 46, 1),
            new(93, "Potassium Nitrate", ["potassium nitrate"], "7757-79-1", "KNO3", "KNO₃", 101.103, "K+1/NO3-1", "K+1", 20, 1, "NO3-1", 40, 1),
            new(94, "Potassium Hydroxide", ["potassium hydroxide"], "1310-58-3", "KOH", "KOH", 56.105, "K+1/OH-1", "K+1", 20, 1, "OH-1", 47, 1),
            new(95, "Potassium Phosphate", ["potassium phosphate"], "7778-53-2", "K3PO4", "K₃PO₄", 212.265, "K+1/PO4-3", "K+1", 20, 3, "PO4-3", 61, 1),
            new(96, "Potassium Thiocyanate", ["potassium thiocyanate"], "333-20-0", "KSCN", "KSCN", 97.176, "K+1/SCN-1", "K+1", 20, 1, "SCN-1", 52, 1),
            new(97, "Potassium Sulfate", ["potassium sulfate"], "7778-80-5", "K2SO4", "K₂SO₄", 174.254, "K+1/SO4-2", "K+1", 20, 2, "SO4-2", 48, 1),
            new(98, "Lanthanum Bromide", ["lanthanum bromide"], "13536-79-3", "LaBr3", "LaBr₃", 378.618, "La+3/Br-1", "La+3", 21, 1, "Br-1", 42, 3),
            new(99, "Lanthanum Bromate", ["lanthanum bromate"], "28958-23-8", "La(BrO3)3", "La(BrO₃)₃", 522.612, "La+3/BrO3-1", "La+3", 21, 1, "BrO3-1", 49, 3),
            new(100, "Lanthanum Chloride", ["lanthanum chloride"], "10099-58-8", "LaCl3", "LaCl₃", 245.265, "La+3/Cl-1", "La+3", 21, 1, "Cl-1", 43, 3),
            new(101, "Lanthanum Perchlorate", ["lanthanum perchlorate"], "14017-46-0", "La(ClO4)3", "La(ClO₄)₃", 437.259, "La+3/ClO4-1", "La+3", 21, 1, "ClO4-1", 39, 3),
            new(102, "Lanthanum Nitrate", ["lanthanum nitrate"], "10277-43-7", "La(NO3)3", "La(NO₃)₃", 324.921, "La+3/NO3-1", "La+3", 21, 1, "NO3-1", 40, 3),
            new(103, "Lithium Acetate", ["lithium acetate"], "546-89-4", "LiCH3COO", "LiCH₃COO", 65.986, "Li+1/Acetic-1", "Li+1", 22, 1, "Acetic-1", 41, 1),
            new(104, "Lithium Bromide", ["lithium bromide"], "7550-35-8", "LiBr", "LiBr", 86.845, "Li+1/Br-1", "Li+1", 22, 1, "Br-1", 42, 1),
            new(105, "Lithium Bromate", ["lithium bromate"], "13550-28-2", "LiBrO3", "LiBrO₃", 134.843, "Li+1/BrO3-1", "Li+1", 22, 1, "BrO3-1", 49, 1),
            new(106, "Lithium Chloride", ["lithium chloride"], "7447-41-8", "LiCl", "LiCl", 42.394, "Li+1/Cl-1", "Li+1", 22, 1, "Cl-1", 43, 1),
            new(107, "Lithium Chlorate", ["lithium chlorate"], "13453-71-9", "LiClO3", "LiClO₃", 90.392, "Li+1/ClO3-1", "Li+1", 22, 1, "ClO3-1", 54, 1),
            new(108, "Lithium Perchlorate", ["lithium perchlorate"], "7791-03-9", "LiClO4", "LiClO₄", 106.392, "Li+1/ClO4-1", "Li+1", 22, 1, "ClO4-1", 39, 1),
            new(109, "Lithium Iodide", ["lithium iodide"], "10377-51-2", "LiI", "LiI", 133.846, "Li+1/I-1", "Li+1", 22, 1, "I-1", 44, 1),
            new(110, "Lithium Nitrite", ["lithium nitrite"], "13568-33-7", "LiNO2", "LiNO₂", 52.946, "Li+1/NO2-1", "Li+1", 22, 1, "NO2-1", 46, 1),
            new(111, "Lithium Nitrate", ["lithium nitrate"], "7790-69-4", "LiNO3", "LiNO₃", 68.946, "Li+1/NO3-1", "Li+1", 22, 1, "NO3-1", 40, 1),
            new(112, "Lithium Hydroxide", ["lithium hydroxide"], "1310-65-2", "LiOH", "LiOH", 23.948, "Li+1/OH-1", "Li+1", 22, 1, "OH-1", 47, 1),
            new(113, "Lithium Sulfate", ["lithium sulfate"], "10377-48-7", "Li2SO4", "Li₂SO₄", 109.940, "Li+1/SO4-2", "Li+1", 22, 2, "SO4-2", 48, 1),
            new(114, "Tetramethylammonium Bromide", ["tetramethylammonium bromide"], "64-20-0", "(CH3)4NBr", "(TMA)Br", 154.050, "Me4N+1/Br-1", "Me4N+1", 23, 1, "Br-1", 42, 1),
            new(115, "Tetramethylammonium Chloride", ["tetramethylammonium chloride"], "75-57-0", "(CH3)4NCl", "(TMA)Cl", 109.599, "Me4N+1/Cl-1", "Me4N+1", 23, 1, "Cl-1", 43, 1),
            new(116, "Tetramethylammonium Fluoride", ["tetramethylammonium fluoride"], "373-68-2", "(CH3)4NF", "(TMA)F", 93.144, "Me4N+1/F-1", "Me4N+1", 23, 1, "F-1", 45, 1),
            new(117, "Tetramethylammonium Nitrate", ["tetramethylammonium nitrate"], "1941-24-8", "(CH3)4NNO3", "(TMA)NO₃", 136.151, "Me4N+1/NO3-1", "Me4N+1", 23, 1, "NO3-1", 40, 1),
            new(118, "Magnesium Acetate", ["magnesium acetate"], "142-72-3", "Mg(CH3COO)2", "Mg(CH₃COO)₂", 142.395, "Mg+2/Acetic-1", "Mg+2", 24, 1, "Acetic-1", 41, 2),
            new(119, "Magnesium Bromide", ["magnesium bromide"], " 7789-48-2 ", "MgBr2", "MgBr₂", 184.113, "Mg+2/Br-1", "Mg+2", 24, 1, "Br-1", 42, 2),
            new(120, "Magnesium Chloride", ["magnesium chloride"], "7786-30-3", "MgCl2", "MgCl₂", 95.211, "Mg+2/Cl-1", "Mg+2", 24, 1, "Cl-1", 43, 2),
            new(121, "Magnesium Perchlorate", ["magnesium perchlorate"], "10034-81-8", "Mg(ClO4)2", "Mg(ClO₄)₂", 223.207, "Mg+2/ClO4-1", "Mg+2", 24, 1, "ClO4-1", 39, 2),
            new(122, "Magnesium Iodide", ["magnesium iodide"], "10377-58-9", "MgI2", "MgI₂", 278.115, "Mg+2/I-1", "Mg+2", 24, 1, "I-1", 44, 2),
            new(123, "Magnesium Nitrate", ["magnesium nitrate"], "10377-60-3", "Mg(NO3)2", "Mg(NO₃)₂", 148.315, "Mg+2/NO3-1", "Mg+2", 24, 1, "NO3-1", 40, 2),
            new(124, "Magnesium Sulfate", ["magnesium sulfate"], "7487-88-9", "MgSO4", "MgSO₄", 120.363, "Mg+2/SO4-2", "Mg+2", 24, 1, "SO4-2", 48, 1),
            new(125, "Manganese Bromide", ["manganese bromide"], "13446-03-2", "MnBr2", "MnBr₂", 214.746, "Mn+2/Br-1", "Mn+2", 25, 1, "Br-1", 42, 2),
            new(126, "Manganese Chloride", ["manganese chloride"], "7773-01-5", "MnCl2", "MnCl₂", 125.844, "Mn+2/Cl-1", "Mn+2", 25, 1, "Cl-1", 43, 2),
            new(127, "Manganese Perchlorate", ["manganese perchlorate"], "13770-15-5", "Mn(ClO4)2", "Mn(ClO₄)₂", 253.840, "Mn+2/ClO4-1", "Mn+2", 25, 1, "ClO4-1", 39, 2),
            new(128, "Manganese Nitrate", ["manganese nitrate"], "10377-66-9", "Mn(NO3)2", "Mn(NO₃)₂", 178.948, "Mn+2/NO3-1", "Mn+2", 25, 1, "NO3-1", 40, 2),
            new(129, "Sodium Acetate", ["sodium acetate"], "127-09-3", "NaCH3COO", "NaCH₃COO", 82.035, "Na+1/Acetic-1", "Na+1", 26, 1, "Acetic-1", 41, 1),
            new(130, "Sodium Benzoate", ["sodium benzoate"], "532-32-1", "NaC6H5COO", "NaC₆H₅COO", 144.106, "Na+1/Benzoic-1", "Na+1", 26, 1, "Benzoic-1", 62, 1),
            new(131, "Sodium Bromide", ["sodium bromide"], "7647-15-6", "NaBr", "NaBr", 102.894, "Na+1/Br-1", "Na+1", 26, 1, "Br-1", 42, 1),
            new(132, "Sodium Bromate", ["sodium bromate"], "7789-38-0", "NaBrO3", "NaBrO₃", 150.892, "Na+1/BrO3-1", "Na+1", 26, 1, "BrO3-1", 49, 1),
            new(133, "Sodium Triflate", ["sodium triflate"], "2926-30-9", "NaCF3SO3", "NaCF₃SO₃", 172.054, "Na+1/CF3SO3-1", "Na+1", 26, 1, "CF3SO3-1", 63, 1),
            new(134, "Sodium Carbonate", ["sodium carbonate"], "497-19-8", "Na2CO3", "Na₂CO₃", 105.989, "Na+1/CO3-2", "Na+1", 26, 2, "CO3-2", 53, 1),
            new(135, "Sodium Chloride", ["sodium chloride"], "7647-14-5", "NaCl", "NaCl", 58.443, "Na+1/Cl-1", "Na+1", 26, 1, "Cl-1", 43, 1),
            new(136, "Sodium Chlorate", ["sodium chlorate"], "7775-09-9", "NaClO3", "NaClO₃", 106.441, "Na+1/ClO3-1", "Na+1", 26, 1, "ClO3-1", 54, 1),
            new(137, "Sodium Perchlorate", ["sodium perchlorate"], "7601-89-0", "NaClO4", "NaClO₄", 122.441, "Na+1/ClO4-1", "Na+1", 26, 1, "ClO4-1", 39, 1),
            new(138, "Sodium Chromate", ["sodium chromate"], "7775-11-3", "Na2CrO4", "Na₂CrO₄", 161.974, "Na+1/CrO4-2", "Na+1", 26, 2, "CrO4-2", 56, 1),
            new(139, "Sodium Fluoride", ["sodium fluoride"], "7681-49-4", "NaF", "NaF", 41.988, "Na+1/F-1", "Na+1", 26, 1, "F-1", 45, 1),
            new(140, "Sodium Formate", ["sodium formate"], "141-53-7", "NaHCOO", "NaHCOO", 68.008, "Na+1/Formic-1", "Na+1", 26, 1, "Formic-1", 59, 1),
            new(141, "Sodium Bicarbonate", ["sodium bicarbonate"], "144-55-8", "NaHCO3", "NaHCO₃", 84.007, "Na+1/H+1_CO3-2", "Na+1", 26, 1, "H+1_CO3-2", 60, 1),
            new(142, "Sodium Hydrogen phosphate", ["sodium hydrogen phosphate"], "7558-79-4", "Na2HPO4", "Na₂HPO₄", 141.959, "Na+1/H+1_PO4-3", "Na+1", 26, 2, "H+1_PO4-3", 50, 1),
            new(143, "Sodium Hydrogensuccinate", ["sodium hydrogensuccinate"], "2922-54-5", "NaHC4H4O4", "NaHC₄H₄O₄", 140.071, "Na+1/H+1_Succinic-2", "Na+1", 26, 1, "H+1_Succinic-2", 64, 1),
            new(144, "Sodium Dihydrogen phosphate", ["sodium dihydrogen phosphate"], "7558-80-7", "NaH2PO4", "NaH₂PO₄", 119.977, "Na+1/H+1(2)_PO4-3", "Na+1", 26, 1, "H+1(2)_PO4-3", 51, 1),
            new(145, "Sodium Iodide", ["sodium iodide"], "7681-82-5", "NaI", "NaI", 149.895, "Na+1/I-1", "Na+1", 26, 1, "I-1", 44, 1),
            new(146, "Sodium Nitrite", ["sodium nitrite"], "7632-00-0", "NaNO2", "NaNO₂", 68.995, "Na+1/NO2-1", "Na+1", 26, 1, "NO2-1", 46, 1),
            new(147, "Sodium Nitrate", ["sodium nitrate"], "7631-99-4", "NaNO3", "NaNO₃", 84.995, "Na+1/NO3-1", "Na+1", 26, 1, "NO3-1", 40, 1),
            new(148, "Sodium Hydroxide", ["sodium hydroxide"], "1310-73-2", "NaOH", "NaOH", 39.997, "Na+1/OH-1", "Na+1", 26, 1, "OH-1", 47, 1),
            new(149, "Sodium Phosphate", ["sodium phosphate"], "7601-54-9", "Na3PO4", "Na₃PO₄", 163.941, "Na+1/PO4-3", "Na+1", 26, 3, "PO4-3", 61, 1),
            new(150, "Sodium Propanoate", ["sodium propanoate"], "137-40-6", "NaC2H5COO", "NaC₂H₅COO", 96.0615, "Na+1/Propanoic-1", "Na+1", 26, 1, "Propanoic-1", 65, 1),
            new(151, "Sodium Thiosulfate", ["sodium thiosulfate"], "7772-98-7", "Na2S2O3", "Na₂S₂O₃", 158.098, "Na+1/S2O3-2", "Na+1", 26, 2, "S2O3-2", 66, 1),
            new(152, "Sodium Thiocyanate", ["sodium thiocyanate"], "540-72-7", "NaSCN", "NaSCN", 81.068, "Na+1/SCN-1", "Na+1", 26, 1, "SCN-1", 52, 1),
            new(153, "Sodium Sulfite", ["sodium sulfite"], "7757-83-7", "Na2SO3", "Na₂SO₃", 126.038, "Na+1/SO3-2", "Na+1", 26, 2, "SO3-2", 67, 1),
            new(154, "Sodium Sulfate", ["sodium sulfate"], "7757-82-6", "Na2SO4", "Na₂SO₄", 142.038, "Na+1/SO4-2", "Na+1", 26, 2, "SO4-2", 48, 1),
            new(155, "Sodium Succinate", ["sodium succinate"], "150-90-3", "Na2C4H4O4", "Na₂C₄H₄O₄", 162.053, "Na+1/Succinic-2", "Na+1", 26, 2, "Succinic-2", 68, 1),
            new(156, "Neodymium Bromide", ["neodymium bromide"], "13536-80-6", "NdBr3", "NdBr₃", 383.952, "Nd+3/Br-1", "Nd+3", 27, 1, "Br-1", 42, 3),
            new(157, "Neodymium Bromate", ["neodymium bromate"], "15162-92-2", "Nd(BrO3)3", "Nd(BrO₃)₃", 527.946, "Nd+3/BrO3-1", "Nd+3", 27, 1, "BrO3-1", 49, 3),
            new(158, "Neodymium Chloride", ["neodymium chloride"], "10024-93-8", "NdCl3", "NdCl₃", 250.599, "Nd+3/Cl-1", "Nd+3", 27, 1, "Cl-1", 43, 3),
            new(159, "Neodymium Perchlorate", ["neodymium perchlorate"], "13498-06-1", "Nd(ClO4)3", "Nd(ClO₄)₃", 442.593, "Nd+3/ClO4-1", "Nd+3", 27, 1, "ClO4-1", 39, 3),
            new(160, "Neodymium Nitrate", ["neodymium nitrate"], "10045-95-1", "Nd(NO3)3", "Nd(NO₃)₃", 330.255, "Nd+3/NO3-1", "Nd+3", 27, 1, "NO3-1", 40, 3),
            new(161, "Nickel Bromide", ["nickel bromide"], "13462-88-9", "NiBr2", "NiBr₂", 218.498, "Ni+2/Br-1", "Ni+2", 28, 1, "Br-1", 42, 2),
            new(162, "Nickel Chloride", ["nickel chloride"], "7718-54-9", "NiCl2", "NiCl₂", 129.596, "Ni+2/Cl-1", "Ni+2", 28, 1, "Cl-1", 43, 2),
            new(163, "Nickel Perchlorate", ["nickel perchlorate"], "13520-61-1", "Ni(ClO4)2", "Ni(ClO₄)₂", 257.592, "Ni+2/ClO4-1", "Ni+2", 28, 1, "ClO4-1", 39, 2),
            new(164, "Nickel Nitrate", ["nickel nitrate"], "13138-45-9", "Ni(NO3)2", "Ni(NO₃)₂", 182.700, "Ni+2/NO3-1", "Ni+2", 28, 1, "NO3-1", 40, 2),
            new(165, "Nickel Sulfate", ["nickel sulfate"], "7786-81-4", "NiSO4", "NiSO₄", 154.748, "Ni+2/SO4-2", "Ni+2", 28, 1, "SO4-2", 48, 1),
            new(166, "Lead Perchlorate", ["lead perchlorate"], "13637-76-8", "Pb(ClO4)2", "Pb(ClO₄)₂", 406.102, "Pb+2/ClO4-1", "Pb+2", 29, 1, "ClO4-1", 39, 2),
            new(167, "Lead Nitrate", ["lead nitrate"], "10099-74-8", "Pb(NO3)2", "Pb(NO₃)₂", 331.210, "Pb+2/NO3-1", "Pb+2", 29, 1, "NO3-1", 40, 2),
            new(168, "Praseodymium Bromide", ["praseodymium bromide"], "13536-53-3", "PrBr3", "PrBr₃", 380.620, "Pr+3/Br-1", "Pr+3", 30, 1, "Br-1", 42, 3),
            new(169, "Praseodymium Bromate", ["praseodymium bromate"], "15162-93-3", "Pr(BrO3)3", "Pr(BrO₃)₃", 524.614, "Pr+3/BrO3-1", "Pr+3", 30, 1, "BrO3-1", 49, 3),
            new(170, "Praseodymium Chloride", ["praseodymium chloride"], "10361-79-2", "PrCl3", "PrCl₃", 247.267, "Pr+3/Cl-1", "Pr+3", 30, 1, "Cl-1", 43, 3),
            new(171, "Praseodymium Perchlorate", ["praseodymium perchlorate"], "13498-07-2", "Pr(ClO4)3", "Pr(ClO₄)₃", 439.261, "Pr+3/ClO4-1", "Pr+3", 30, 1, "ClO4-1", 39, 3),
            new(172, "Praseodymium Nitrate", ["praseodymium nitrate"], "15878-77-0", "Pr(NO3)3", "Pr(NO₃)₃", 326.923, "Pr+3/NO3-1", "Pr+3", 30, 1, "NO3-1", 40, 3),
            new(173, "Rubidium Acetate", ["rubidium acetate"], "563-67-7", "RbCH3COO", "RbCH₃COO", 144.513, "Rb+1/Acetic-1", "Rb+1", 31, 1, "Acetic-1", 41, 1),
            new(174, "Rubidium Bromide", ["rubidium bromide"], "7789-39-1", "RbBr", "RbBr", 165.372, "Rb+1/Br-1", "Rb+1", 31, 1, "Br-1", 42, 1),
            new(175, "Rubidium Chloride", ["rubidium chloride"], "7791-11-9", "RbCl", "RbCl", 120.921, "Rb+1/Cl-1", "Rb+1", 31, 1, "Cl-1", 43, 1),
            new(176, "Rubidium Fluoride", ["rubidium fluoride"], "13446-74-7", "RbF", "RbF", 104.466, "Rb+1/F-1", "Rb+1", 31, 1, "F-1", 45, 1),
            new(177, "Rubidium Iodide", ["rubidium iodide"], "7790-29-6", "RbI", "RbI", 212.373, "Rb+1/I-1", "Rb+1", 31, 1, "I-1", 44, 1),
            new(178, "Rubidium Nitrite", ["rubidium nitrite"], "13825-25-7", "RbNO2", "RbNO₂", 131.473, "Rb+1/NO2-1", "Rb+1", 31, 1, "NO2-1", 46, 1),
            new(179, "Rubidium Nitrate", ["rubidium nitrate"], "13126-12-0", "RbNO3", "RbNO₃", 147.473, "Rb+1/NO3-1", "Rb+1", 31, 1, "NO3-1", 40, 1),
            new(180, "Rubidium Hydroxide", ["rubidium hydroxide"], "1310-82-3", "RbOH", "RbOH", 102.475, "Rb+1/OH-1", "Rb+1", 31, 1, "OH-1", 47, 1),
            new(181, "Rubidium Sulfate", ["rubidium sulfate"], "7488-54-2", "Rb2SO4", "Rb₂SO₄", 266.994, "Rb+1/SO4-2", "Rb+1", 31, 2, "SO4-2", 48, 1),
            new(182, "Scandium Bromide", ["scandium bromide"], "13465-59-3", "ScBr3", "ScBr₃", 284.6679, "Sc+3/Br-1", "Sc+3", 32, 1, "Br-1", 42, 3),
            new(183, "Scandium Chloride", ["scandium chloride"], "10361-84-9", "ScCl3", "ScCl₃", 151.3149, "Sc+3/Cl-1", "Sc+3", 32, 1, "Cl-1", 43, 3),
            new(184, "Scandium Perchlorate", ["scandium perchlorate"], "14066-05-8", "Sc(ClO4)3", "Sc(ClO₄)₃", 343.3089, "Sc+3/ClO4-1", "Sc+3", 32, 1, "ClO4-1", 39, 3),
            new(185, "Scandium Nitrate", ["scandium nitrate"], "13465-60-6", "Sc(NO3)3", "Sc(NO₃)₃", 230.9709, "Sc+3/NO3-1", "Sc+3", 32, 1, "NO3-1", 40, 3),
            new(186, "Samarium Bromide", ["samarium bromide"], "13759-87-0", "SmBr3", "SmBr₃", 390.072, "Sm+3/Br-1", "Sm+3", 33, 1, "Br-1", 42, 3),
            new(187, "Samarium Bromate", ["samarium bromate"], "28958-26-1", "Sm(BrO3)3", "Sm(BrO₃)₃", 534.066, "Sm+3/BrO3-1", "Sm+3", 33, 1, "BrO3-1", 49, 3),
            new(188, "Samarium Chloride", ["samarium chloride"], "13465-55-9", "SmCl3", "SmCl₃", 256.719, "Sm+3/Cl-1", "Sm+3", 33, 1, "Cl-1", 43, 3),
            new(189, "Samarium Perchlorate", ["samarium perchlorate"], "13569-60-3", "Sm(ClO4)3", "Sm(ClO₄)₃", 448.713, "Sm+3/ClO4-1", "Sm+3", 33, 1, "ClO4-1", 39, 3),
            new(190, "Samarium Nitrate", ["samarium nitrate"], "10361-83-8", "Sm(NO3)3", "Sm(NO₃)₃", 336.375, "Sm+3/NO3-1", "Sm+3", 33, 1, "NO3-1", 40, 3),
            new(191, "Strontium Bromide", ["strontium bromide"], "10476-81-0", "SrBr2", "SrBr₂", 247.428, "Sr+2/Br-1", "Sr+2", 34, 1, "Br-1", 42, 2),
            new(192, "Strontium Chloride", ["strontium chloride"], "10476-85-4", "SrCl2", "SrCl₂", 158.526, "Sr+2/Cl-1", "Sr+2", 34, 1, "Cl-1", 43, 2),
            new(193, "Strontium Perchlorate", ["strontium perchlorate"], "13450-97-0", "Sr(ClO4)2", "Sr(ClO₄)₂", 286.522, "Sr+2/ClO4-1", "Sr+2", 34, 1, "ClO4-1", 39, 2),
            new(194, "Strontium Iodide", ["strontium iodide"], "10476-86-5", "SrI2", "SrI₂", 341.430, "Sr+2/I-1", "Sr+2", 34, 1, "I-1", 44, 2),
            new(195, "Strontium Nitrate", ["strontium nitrate"], "10042-76-9", "Sr(NO3)2", "Sr(NO₃)₂", 211.630, "Sr+2/NO3-1", "Sr+2", 34, 1, "NO3-1", 40, 2),
            new(196, "Thallium Acetate", ["thallium acetate"], "563-68-8", "TlCH3COO", "TlCH₃COO", 263.428, "Tl+1/Acetic-1", "Tl+1", 35, 1, "Acetic-1", 41, 1),
            new(197, "Thallium Perchlorate", ["thallium perchlorate"], "13453-40-2", "TlClO4", "TlClO₄", 303.834, "Tl+1/ClO4-1", "Tl+1", 35, 1, "ClO4-1", 39, 1),
            new(198, "Thallium Nitrite", ["thallium nitrite"], "13826-63-6", "TlNO2", "TlNO₂", 250.388, "Tl+1/NO2-1", "Tl+1", 35, 1, "NO2-1", 46, 1),
            new(199, "Uranyl Chloride", ["uranyl chloride"], "7791-26-6", "UO2Cl2", "UO₂Cl₂", 340.934, "UO2+2/Cl-1", "UO2+2", 36, 1, "Cl-1", 43, 2),
            new(200, "Uranyl Perchlorate", ["uranyl perchlorate"], "13093-00-0", "UO2(ClO4)2", "UO₂(ClO₄)₂", 468.930, "UO2+2/ClO4-1", "UO2+2", 36, 1, "ClO4-1", 39, 2),
            new(201, "Uranyl Nitrate", ["uranyl nitrate"], "10102-06-4", "UO2(NO3)2", "UO₂(NO₃)₂", 394.038, "UO2+2/NO3-1", "UO2+2", 36, 1, "NO3-1", 40, 2),
            new(202, "Uranyl Sulfate", ["uranyl sulfate"], "1314-64-3", "UO2SO4", "UO₂SO₄", 732.172, "UO2+2/SO4-2", "UO2+2", 36, 2, "SO4-2", 48, 2),
            new(203, "Yttrium Bromate", ["yttrium bromate"], "14017-39-1", "Y(BrO3)3", "Y(BrO₃)₃", 472.6119, "Y+3/BrO3-1", "Y+3", 37, 1, "BrO3-1", 49, 3),
            new(204, "Yttrium Chloride", ["yttrium chloride"], " 10361-92-9 ", "YCl3", "YCl₃", 195.2649, "Y+3/Cl-1", "Y+3", 37, 1, "Cl-1", 43, 3),
            new(205, "Yttrium Nitrate", ["yttrium nitrate"], "10361-93-0", "Y(NO3)3", "Y(NO₃)₃", 274.9209, "Y+3/NO3-1", "Y+3", 37, 1, "NO3-1", 40, 3),
            new(206, "Zinc Bromide", ["zinc bromide"], "7699-45-8", "ZnBr2", "ZnBr₂", 225.198, "Zn+2/Br-1", "Zn+2", 38, 1, "Br-1", 42, 2),
            new(207, "Zinc Chloride", ["zinc chloride"], "7646-85-7", "ZnCl2", "ZnCl₂", 136.286, "Zn+2/Cl-1", "Zn+2", 38, 1, "Cl-1", 43, 2),
            new(208, "Zinc Perchlorate", ["zinc perchlorate"], "7790-98-9", "Zn(ClO4)2", "Zn(ClO₄)₂", 264.282, "Zn+2/ClO4-1", "Zn+2", 38, 1, "ClO4-1", 39, 2),
            new(209, "Zinc Nitrate", ["zinc nitrate"], "7779-88-6", "Zn(NO3)2", "Zn(NO₃)₂", 189.390, "Zn+2/NO3-1", "Zn+2", 38, 1, "NO3-1", 40, 2),
            new(210, "Zinc Sulfate", ["zinc sulfate"], "7733-02-0", "ZnSO4", "ZnSO₄", 161.438, "Zn+2/SO4-2", "Zn+2", 38, 1, "SO4-2", 48, 1),
        };

        /// <summary>
        /// This is built from Items during type initialization, so Items must stay declared above
        /// it; otherwise Items would still be null here and ToDictionary would throw. ToDictionary
        /// throws ArgumentException on a duplicate key, and OrdinalIgnoreCase treats "Sodium
        /// Chloride" and "sodium chloride" as the same key. An added entry whose Name matches an
        /// existing one, ignoring case, would therefore make the whole type fail to initialize on
        /// first use. Synonyms are not indexed. A synonym still matches here when it equals a Name
        /// ignoring case, which holds for each shown synonym because each is the lowercase form of
        /// its Name.
        /// </summary>
        internal static IReadOnlyDictionary<string, Electrolyte> ByName { get; } =
            Items.ToDictionary(item => item.Name, StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// The same initialization-order and duplicate-key rules apply as for ByName, this time on
        /// Symbol. The comparison is ordinal and case-insensitive, so "na+1/cl-1" finds sodium
        /// chloride. The Formula "NaCl" does not match, nor does "Na+1 / Cl-1" with spaces, because
        /// only exact Symbol text, ignoring case, is a key.
        /// </summary>
        internal static IReadOnlyDictionary<string, Electrolyte> BySymbol { get; } =
            Items.ToDictionary(item => item.Symbol, StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// This is a catalog number running from 1 to 210 in list order. No lookup in this type is
        /// keyed on it, and the constructor accepts any value, including zero or a negative number.
        /// </summary>
        public int Id { get; }
        /// <summary>
        /// This is the key used by ByName and FromName, so it must be unique ignoring case across
        /// the catalog. The constructor turns a null argument into an empty string, so this
        /// property is never null.
        /// </summary>
        public string Name { get; }
        /// <summary>
        /// This is the constructor's own array copy, so later changes to the collection passed in
        /// do not show here. Each catalog row passes a single lowercase synonym. FromName does not
        /// search this list.
        /// </summary>
        public IReadOnlyList<string> Synonyms { get; }
        /// <summary>
        /// This is stored exactly as passed, with no trimming, format check or uniqueness check. No
        /// lookup is keyed on it, and a null argument becomes an empty string.
        /// </summary>
        public string CasRegistryNumber { get; }
        /// <summary>
        /// This is the plain ASCII formula, with digits written inline, for example "Ca(NO3)2". It
        /// is stored as given, and neither FromName nor FromSymbol matches on it.
        /// </summary>
        public string Formula { get; }
        /// <summary>
        /// This is stored as given and is not computed from Formula or from the ion counts. For
        /// example, the sodium chloride row passes 58.443. No range check is made, so zero or
        /// negative values would be kept.
        /// </summary>
        public double MolarMass { get; }
        /// <summary>
        /// In every catalog row this is CationSymbol, then "/", then AnionSymbol, for example
        /// "Ag+1" and "ClO4-1" giving "Ag+1/ClO4-1". The constructor does not check that they
        /// agree. Species carry a signed charge suffix such as "+1" or "-2". Joined parts use "_",
        /// as in "H+1_NH3", with a repeat count in parentheses, as in "H+1(2)_PO4-3". This string
        /// is the key for BySymbol and FromSymbol.
        /// </summary>
        public string Symbol { get; }
        /// <summary>
        /// This is a display form using Unicode subscript digits, for example "CaCl₂". For the
        /// tetraalkylammonium salts it is an abbreviated form, such as "(TBA)Br", rather than a
        /// copy of Formula. No lookup is keyed on it.
        /// </summary>
        public string UnicodeSymbol { get; }
        /// <summary>
        /// This is the text before "/" in Symbol in each catalog row, for example "Bu4N+1". The
        /// constructor does not check that relationship.
        /// </summary>
        public string CationSymbol { get; }
        /// <summary>
        /// In the shown list this falls between 1 and 38. Rows with the same CationSymbol pass the
        /// same value, so "K+1" is 20 in every potassium salt. "Fe+2" and "Fe+3" are different
        /// symbols, so they get different ids, 15 and 16.
        /// </summary>
        public int CationId { get; }
        /// <summary>
        /// This is the number of cations per formula unit as passed in the row, for example 2 for
        /// sodium sulfate ("Na+1", with 2 cations and 1 "SO4-2" anion). It is 1 for calcium
        /// chloride, where the anion count carries the 2.
        /// </summary>
        public int CationCount { get; }
        /// <summary>
        /// This is the text after "/" in Symbol in each catalog row. It may be a compound species
        /// such as "Fe+2_CN-1(6)" in the potassium ferrocyanide row.
        /// </summary>
        public string AnionSymbol { get; }
        /// <summary>
        /// In the shown list this falls between 39 and 68, above every cation id. Rows with the
        /// same AnionSymbol share it, for example 43 for "Cl-1" throughout.
        /// </summary>
        public int AnionId { get; }
        /// <summary>
        /// This is the number of anions per formula unit. In the calcium chloride row it is 2 with
        /// a cation count of 1, so the charges balance: 1 × (+2) + 2 × (−1) = 0. In the potassium
        /// ferrocyanide row the counts are 4 and 1 with anion "Fe+2_CN-1(6)".
        /// </summary>
        public int AnionCount { get; }

        /// <summary>
        /// Because this is internal, code outside the assembly cannot create records and can only
        /// get catalog instances. The parameter order differs from the property order: formula,
        /// unicodeSymbol, molarMass and symbol come in that sequence. Catalog rows are positional,
        /// so in the sodium chloride row, "NaCl", "NaCl", 58.443 and "Na+1/Cl-1" land in Formula,
        /// UnicodeSymbol, MolarMass and Symbol. Swapping two adjacent string arguments would still
        /// compile, so keep new rows in this order.
        /// </summary>
        internal Electrolyte(int id, string name, IEnumerable<string> synonyms, string casRegistryNumber,
            string formula, string unicodeSymbol, double molarMass, string symbol,
            string cationSymbol, int cationId, int cationCount,
            string anionSymbol, int anionId, int anionCount)
        {
            // The id is copied with no check for range or uniqueness.
            Id = id;
            // Null becomes an empty string, so Name is always safe to use as a dictionary key and
            // for ToString. A second record with an empty Name would still collide in ByName.
            Name = name ?? string.Empty;
            // A null argument becomes an empty array, so Synonyms is never null. ToArray takes a
            // snapshot of the argument. Individual elements are not checked for null.
            Synonyms = (synonyms ?? Array.Empty<string>()).ToArray();
            // Null becomes an empty string. The value is otherwise kept as given, surrounding
            // characters included.
            CasRegistryNumber = casRegistryNumber ?? string.Empty;
            // Null becomes an empty string. The value is not parsed or checked against MolarMass.
            Formula = formula ?? string.Empty;
            // No validation is done, so NaN, zero or negative values would pass through unchanged.
            MolarMass = molarMass;
            // Null becomes an empty string, which would then act as a key in BySymbol. Two such
            // records would collide there during initialization.
            Symbol = symbol ?? string.Empty;
            // Null becomes an empty string. This value is used for display only and takes no part
            // in any lookup.
            UnicodeSymbol = unicodeSymbol ?? string.Empty;
            // Null becomes an empty string. The value is not compared with the part of Symbol
            // before "/".
            CationSymbol = cationSymbol ?? string.Empty;
            // The value is copied with no range check against the cation ids used elsewhere in the
            // catalog.
            CationId = cationId;
            // The count is not checked. Zero or negative counts would be stored as given.
            CationCount = cationCount;
            // Null becomes an empty string, the same as for CationSymbol.
            AnionSymbol = anionSymbol ?? string.Empty;
            // The value is copied with no range check against the anion ids used elsewhere in the
            // catalog.
            AnionId = anionId;
            // The count is not checked. Together with CationCount it describes the formula unit,
            // but charge balance is never verified here.
            AnionCount = anionCount;
        }

        /// <summary>
        /// This looks the name up in ByName, ignoring case, and returns the shared catalog
        /// instance, or null on a miss instead of throwing. "POTASSIUM CHLORIDE" returns the record
        /// with Id 79. " Potassium Chloride", with a leading space, returns null because the input
        /// is not trimmed. A null argument makes Dictionary.TryGetValue throw
        /// ArgumentNullException.
        /// </summary>
        public static Electrolyte? FromName(string name) =>
            ByName.TryGetValue(name, out var electrolyte) ? electrolyte : null;

        /// <summary>
        /// This works like FromName but on BySymbol. "k+1/cl-1" returns the potassium chloride
        /// record, while "KCl" or "K+1/Cl-1 " returns null. A null argument throws
        /// ArgumentNullException from TryGetValue.
        /// </summary>
        public static Electrolyte? FromSymbol(string symbol) =>
            BySymbol.TryGetValue(symbol, out var electrolyte) ? electrolyte : null;

        /// <summary>
        /// Returning Name makes list controls and string interpolation show text such as "Potassium
        /// Chloride". It yields an empty string if the record was built with a null name.
        /// </summary>
        public override string ToString() => Name;
    }
}
