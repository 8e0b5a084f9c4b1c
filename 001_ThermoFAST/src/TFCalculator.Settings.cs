/*
 * The user's settings and the user-data folder as a whole: the one-time notices, the folders the
 * dialogs remember, the display units and models, and the files that keep them between runs. The
 * general settings are written as JSON to UserSettingsFile; the models and units go to their own
 * files through their Save methods. This part also deletes and rereads the user's component sets
 * and puts the program back to its defaults.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json;
using System.Text.Json.Serialization;
using ThermoFAST.Message;
using ThermoFAST.Physical;

namespace ThermoFAST
{
    public partial class TFCalculator
    {
        /// <summary>Values that are not numbers (NaN) are written as such.</summary>
        static readonly JsonSerializerOptions jsonOptions = new JsonSerializerOptions
        {
            NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals
        };

        /// <summary>
        /// Whether the disclaimer is shown at start; the start window's "show this window on
        /// startup" box sets it, and the settings file keeps it.
        /// </summary>
        public bool ShowDisclaimer { get; set; } = true;

        /// <summary>Whether switching automatic model selection off still warns, once.</summary>
        public bool ShowAutomaticModelWarning { get; set; } = true;

        /// <summary>Whether editing binary parameters still shows its notice, once.</summary>
        public bool ShowBipEditWarning { get; set; } = true;

        /// <summary>Whether opening the electrolyte calculator still shows its notice, once.</summary>
        public bool ShowElectrolytesNotice { get; set; } = true;

        /// <summary>
        /// Whether SaveGeneralSettings writes the settings file; the user answers on the first
        /// close after the user-data folder was created.
        /// </summary>
        public bool PersistUserSettings { get; set; } = true;

        /// <summary>The folder a mixture was last imported from.</summary>
        public string LastMixtureLoadDirectory { get; set; }

        /// <summary>The folder a custom case was last imported from.</summary>
        public string LastCustomCaseLoadDirectory { get; set; }

        /// <summary>The units the user reads and enters values in.</summary>
        public UnitSet UserUnits { get; } = new UnitSet();

        /// <summary>
        /// Has the host refresh its unit headers whenever a unit of UserUnits changes.
        /// </summary>
        partial void InitialiseUserData()
        {
            UserUnits.PropertyChanged += (sender, e) => UpdateUnits?.Invoke();
        }

        /// <summary>
        /// Reads the settings, units and models files, rereads the user's component sets and
        /// mixtures, and brings back the component set and mixture of the last run. A file that
        /// cannot be read queues a message and leaves the defaults.
        /// </summary>
        public void LoadUserData()
        {
            var settings = new GeneralSettings();
            if (TryReadFile(UserSettingsFile, file => settings = JsonSerializer.Deserialize<GeneralSettings>(File.ReadAllText(file), jsonOptions)))
            {
                ShowDisclaimer = settings.ShowDisclaimer;
                ShowAutomaticModelWarning = settings.ShowAutomaticModelWarning;
                ShowBipEditWarning = settings.ShowBipEditWarning;
                ShowElectrolytesNotice = settings.ShowElectrolytesNotice;
                LastMixtureLoadDirectory = settings.LastMixtureLoadDirectory;
                LastCustomCaseLoadDirectory = settings.LastCustomCaseLoadDirectory;
                Validation.DisplayPrecision = settings.DisplayPrecision;
            }
            LoadDefaultUnitsAndModels();
            TryReadFile(ComponentPropertyOverridesFile, file => ReadOverrides(file, UserMixture.ComponentPropertyOverrides));
            TryReadFile(ComponentFlagOverridesFile, file => ReadOverrides(file, UserMixture.ComponentFlagOverrides));
            TryReadFile(IdealHeatCapacityOverridesFile, file => ReadOverrides(file, UserMixture.IdealHeatCapacityOverrides));

            RefreshUserComponentSets();
            ComponentSet = ComponentSets.FromName(settings.ComponentSet) ?? ComponentSet;
            RefreshMixtures();
            if (settings.CustomMixture != null && Mixtures.Items.Contains(settings.CustomMixture))
                LoadMixture(settings.CustomMixture);
            // The binary parameter overrides belong to the saved mixture of the last run, if it is back.
            if (CustomMixture == settings.CustomMixture && CustomMixture != Mixture.MixtureList.DefaultMixture)
                TryReadFile(BipOverridesFile, file => UserMixture.BipOverrides =
                    JsonSerializer.Deserialize<Dictionary<string, Dictionary<string, double[]>>>(File.ReadAllText(file), jsonOptions));
        }

        /// <summary>
        /// Saves the general settings, the models, the units and the user mixture's overrides of
        /// component attributes and binary parameters, whatever the answer kept in PersistUserSettings.
        /// </summary>
        public void SaveUserData()
        {
            WriteGeneralSettings();
            UserModels.Save(UserModelsFile);
            UserUnits.Save(UserUnitsFile);
            File.WriteAllText(ComponentPropertyOverridesFile, JsonSerializer.Serialize(UserMixture.ComponentPropertyOverrides, jsonOptions));
            File.WriteAllText(ComponentFlagOverridesFile, JsonSerializer.Serialize(UserMixture.ComponentFlagOverrides, jsonOptions));
            File.WriteAllText(IdealHeatCapacityOverridesFile, JsonSerializer.Serialize(UserMixture.IdealHeatCapacityOverrides, jsonOptions));
            File.WriteAllText(BipOverridesFile, JsonSerializer.Serialize(UserMixture.BipOverrides, jsonOptions));
        }

        /// <summary>
        /// Saves the general settings at the end of a run, unless the user chose not to keep them.
        /// </summary>
        public void SaveGeneralSettings()
        {
            if (PersistUserSettings)
                WriteGeneralSettings();
        }

        /// <summary>
        /// Shows every one-time notice again, the disclaimer included.
        /// </summary>
        public void ResetWarnings()
        {
            ShowDisclaimer = true;
            ShowAutomaticModelWarning = true;
            ShowBipEditWarning = true;
            ShowElectrolytesNotice = true;
        }

        /// <summary>
        /// Deletes the files of the user's custom and pseudocomponent sets, rereads the sets and
        /// returns to the default mixture. The first file that cannot be deleted queues a message
        /// and stops the deletion.
        /// </summary>
        public void DeleteUserComponentSets()
        {
            string path = null;
            try
            {
                foreach (var directory in new[] { CustomComponentSetsDirectory, PseudocomponentSetsDirectory })
                {
                    path = directory;
                    if (!Directory.Exists(directory))
                        continue;
                    foreach (var file in Directory.GetFiles(directory))
                    {
                        path = file;
                        File.Delete(file);
                    }
                }
            }
            catch (Exception exception) when (exception is IOException || exception is UnauthorizedAccessException)
            {
                Messages.Enqueue(new UserDataDeletionError(path, exception));
            }
            RefreshUserComponentSets();
            LoadMixture(Mixture.MixtureList.DefaultMixture);
        }

        /// <summary>
        /// Rereads the user's component sets from their folders; the current set stays unless it is
        /// gone, when the built-in set is chosen. A failure queues a message and resets the mixture.
        /// </summary>
        public void RefreshUserComponentSets()
        {
            try
            {
                ComponentSets.LoadCustomComponentSets();
                ComponentSets.LoadPseudocomponentSets();
            }
            catch (Exception exception) when (exception is IOException || exception is UnauthorizedAccessException)
            {
                Messages.Enqueue(new UserDataRefreshError(UserDataDirectory, exception));
                LoadMixture(Mixture.MixtureList.DefaultMixture);
            }
            ComponentSet = ComponentSets.FromName(ComponentSet?.Name) ?? ComponentSets.Items[0];
        }

        /// <summary>
        /// Puts the program back to how a run starts: the built-in component set, the empty
        /// default mixture, and the units and models the user saved as defaults, else the
        /// program's.
        /// </summary>
        public void Reset()
        {
            ComponentSet = ComponentSets.Items[0];
            LoadMixture(Mixture.MixtureList.DefaultMixture);
            UserModels.CopyFrom(new Models.UserModels(this));
            UserUnits.SetUnits(new UnitSet());
            LoadDefaultUnitsAndModels();
        }

        /// <summary>
        /// Reads the units and models the user saved as defaults, where there are any.
        /// </summary>
        void LoadDefaultUnitsAndModels()
        {
            TryReadFile(UserUnitsFile, UserUnits.Load);
            TryReadFile(UserModelsFile, UserModels.Load);
        }

        /// <summary>
        /// Writes the general settings.
        /// </summary>
        void WriteGeneralSettings()
        {
            Directory.CreateDirectory(UserDataDirectory);
            var settings = new GeneralSettings
            {
                ShowDisclaimer = ShowDisclaimer,
                ShowAutomaticModelWarning = ShowAutomaticModelWarning,
                ShowBipEditWarning = ShowBipEditWarning,
                ShowElectrolytesNotice = ShowElectrolytesNotice,
                DisplayPrecision = Validation.DisplayPrecision,
                ComponentSet = ComponentSet?.Name,
                CustomMixture = CustomMixture,
                LastMixtureLoadDirectory = LastMixtureLoadDirectory,
                LastCustomCaseLoadDirectory = LastCustomCaseLoadDirectory
            };
            File.WriteAllText(UserSettingsFile, JsonSerializer.Serialize(settings, jsonOptions));
        }

        /// <summary>
        /// Replaces the overrides held with those of a file SaveUserData wrote.
        /// </summary>
        static void ReadOverrides<T>(string fileName, Dictionary<string, T> overrides)
        {
            var read = JsonSerializer.Deserialize<Dictionary<string, T>>(File.ReadAllText(fileName), jsonOptions);
            overrides.Clear();
            foreach (var pair in read)
                overrides.Add(pair.Key, pair.Value);
        }

        /// <summary>
        /// Reads a file of the user-data folder if it exists; a failure queues a message. Returns
        /// whether the file was read.
        /// </summary>
        bool TryReadFile(string fileName, Action<string> read)
        {
            if (!File.Exists(fileName))
                return false;
            try
            {
                read(fileName);
                return true;
            }
            catch (Exception exception)
            {
                Messages.Enqueue(new DataFileReadError(fileName, exception.Message));
                return false;
            }
        }

        /// <summary>
        /// The general settings as the settings file holds them.
        /// </summary>
        class GeneralSettings
        {
            public bool ShowDisclaimer { get; set; } = true;
            public bool ShowAutomaticModelWarning { get; set; } = true;
            public bool ShowBipEditWarning { get; set; } = true;
            public bool ShowElectrolytesNotice { get; set; } = true;
            public int DisplayPrecision { get; set; } = 5;
            public string ComponentSet { get; set; }
            public string CustomMixture { get; set; }
            public string LastMixtureLoadDirectory { get; set; }
            public string LastCustomCaseLoadDirectory { get; set; }
        }
    }
}
