/*
 * The user data folder and the files and folders the program keeps in it: saved mixtures,
 * component sets, pseudocomponent sets, tuning datasets, documents, settings and overrides. The
 * host configures the folder once at start; every path below is derived from it when read.
 */
using System;
using System.IO;

namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private static string userDataDirectory = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.Personal), "ThermoFAST");

        /// <summary>
        /// Sets the user data folder for this process; call before any calculator is built.
        /// </summary>
        public static void ConfigureUserDataDirectory(string directory)
        {
            userDataDirectory = directory;
        }

        /// <summary>The user data folder in use.</summary>
        public static string UserDataDirectory => userDataDirectory;

        /// <summary>Saved mixtures, one <c>&lt;name&gt;.json</c> each.</summary>
        public static string CustomFluidsDirectory => Path.Combine(UserDataDirectory, "Mixtures");

        /// <summary>Custom component sets, one <c>&lt;set&gt;.json</c> each.</summary>
        public static string CustomComponentSetsDirectory => Path.Combine(UserDataDirectory, "Component Sets");

        /// <summary>Pseudocomponent sets, one <c>&lt;set&gt;.txt</c> each.</summary>
        public static string PseudocomponentSetsDirectory => Path.Combine(UserDataDirectory, "Pseudocomponent Sets");

        /// <summary>Custom binary interaction parameter sets.</summary>
        public static string CustomBipSetDirectory => Path.Combine(UserDataDirectory, "BIP Sets");

        /// <summary>Saved solid–fluid equilibrium tuning datasets.</summary>
        public static string TuningSfeDatasetDirectory => Path.Combine(UserDataDirectory, "Tuning", "SFE");

        /// <summary>Saved vapour–liquid equilibrium tuning datasets.</summary>
        public static string TuningVleDatasetDirectory => Path.Combine(UserDataDirectory, "Tuning", "VLE");

        /// <summary>Documents extracted from the program (manual, licence, papers).</summary>
        public static string DocumentsDirectory => Path.Combine(UserDataDirectory, "Documents");

        /// <summary>Cases exported for CAPE-OPEN.</summary>
        public static string CapeOpenDataDirectory => Path.Combine(UserDataDirectory, "CAPE-OPEN");

        /// <summary>General user settings.</summary>
        public static string UserSettingsFile => Path.Combine(UserDataDirectory, "UserSettings.json");

        /// <summary>The user's default models.</summary>
        public static string UserModelsFile => Path.Combine(UserDataDirectory, "UserModels.json");

        /// <summary>The user's default units.</summary>
        public static string UserUnitsFile => Path.Combine(UserDataDirectory, "UserUnits.json");

        /// <summary>Overrides of component properties.</summary>
        public static string ComponentPropertyOverridesFile => Path.Combine(UserDataDirectory, "ComponentPropertyOverrides.json");

        /// <summary>Overrides of component flags.</summary>
        public static string ComponentFlagOverridesFile => Path.Combine(UserDataDirectory, "ComponentFlagOverrides.json");

        /// <summary>Overrides of ideal-gas heat capacities.</summary>
        public static string IdealHeatCapacityOverridesFile => Path.Combine(UserDataDirectory, "IdealHeatCapacityOverrides.json");

        /// <summary>Overrides of the user mixture's binary parameters.</summary>
        public static string BipOverridesFile => Path.Combine(UserDataDirectory, "BipOverrides.json");
    }
}
