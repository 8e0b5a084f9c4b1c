/*
 * Keeps a small JSON bootstrap file that records the chosen user data folder and an optional
 * pending change to another folder, with a None, Copy or Move transfer. Every folder passes
 * through Normalize and, where used, Validate. At startup StartSession holds a shared handle on a
 * session file beside the bootstrap file. Only when no other instance holds that file does it take
 * the handle exclusively and let UserDataMigration apply the pending change.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security;
using System.Text.Json;

namespace ThermoFAST
{
    internal sealed class UserDataFolderChange
    {
        public string Directory { get; }
        public UserDataTransfer Transfer { get; }
        public UserDataFolderChange(string directory, UserDataTransfer transfer) { Directory = directory; Transfer = transfer; }
    }

    /// <summary>
    /// The small bootstrap file lives in the standard per-user data folder and only records
    /// where the larger, user-selectable ThermoFAST application data should live.
    /// </summary>
    internal sealed class UserDataLocation
    {
        public string ConfigurationFile { get; }

        public UserDataLocation(string configurationFile)
        {
            ConfigurationFile = Path.GetFullPath(configurationFile);
        }

        public static UserDataLocation ForCurrentUser()
        {
            string root = KnownFolder(Environment.SpecialFolder.LocalApplicationData);
            return new UserDataLocation(Path.Combine(root, "ThermoFAST", "bootstrap.json"));
        }

        public static string DefaultDirectory =>
            Path.Combine(KnownFolder(Environment.SpecialFolder.Personal), "ThermoFAST");

        static string KnownFolder(Environment.SpecialFolder folder)
        {
            string path = Environment.GetFolderPath(folder);
            // Never fall back to the executable directory when Windows provides no location.
            if (string.IsNullOrWhiteSpace(path))
                throw new IOException($"Windows did not provide a location for {folder}.");
            return path;
        }

        public string Read() => Read(out _);

        /// <summary>
        /// Returns null when the bootstrap file or its folder is missing; other read errors and
        /// malformed JSON throw. Both stored folders go through Normalize, so a relative path or a
        /// root path in the file is rejected here.
        /// </summary>
        internal string Read(out UserDataFolderChange pending)
        {
            pending = null;
            string json;
            try
            {
                json = File.ReadAllText(ConfigurationFile);
            }
            catch (FileNotFoundException) { return null; }
            catch (DirectoryNotFoundException) { return null; }
            using (var document = JsonDocument.Parse(json))
            {
                if (document.RootElement.ValueKind != JsonValueKind.Object ||
                    !document.RootElement.TryGetProperty("userDataDirectory", out var directory) ||
                    directory.ValueKind != JsonValueKind.String)
                    throw new IOException("The saved user data folder setting is invalid.");
                string directoryText = Normalize(directory.GetString());
                if (document.RootElement.TryGetProperty("pendingChange", out var change))
                {
                    if (change.ValueKind != JsonValueKind.Object ||
                        !change.TryGetProperty("directory", out var pendingDirectory) ||
                        !change.TryGetProperty("transfer", out var transfer) ||
                        pendingDirectory.ValueKind != JsonValueKind.String || transfer.ValueKind != JsonValueKind.String)
                        throw new IOException("The pending user data folder change is invalid.");
                    UserDataTransfer value;
                    // The names must match exactly, in the same case that Save writes with the
                    // enum's ToString.
                    switch (transfer.GetString())
                    {
                        case "None": value = UserDataTransfer.None; break;
                        case "Copy": value = UserDataTransfer.Copy; break;
                        case "Move": value = UserDataTransfer.Move; break;
                        default: throw new IOException("The saved data transfer option is invalid.");
                    }
                    pending = new UserDataFolderChange(Normalize(pendingDirectory.GetString()), value);
                }
                return directoryText;
            }
        }

        /// <summary>
        /// Returns null when nothing is saved and the default folder is missing. Otherwise the
        /// folder is validated without being created, and a default that passes is saved so later
        /// reads find it.
        /// </summary>
        public string ResolveExistingDirectory(string defaultDirectory)
        {
            string saved = Read();
            // With no saved setting, use the default folder only if it already exists.
            if (saved == null && !Directory.Exists(defaultDirectory)) return null;
            string validated = Validate(saved ?? defaultDirectory, create: false);
            if (saved == null) Save(validated);
            return validated;
        }

        /// <summary>
        /// Rejects empty and relative paths and rooted paths whose root is shorter than three
        /// characters, such as a bare backslash. Trailing separators are trimmed, so
        /// D:\Research\ThermoFAST\ becomes D:\Research\ThermoFAST. D:\ trims to D:, which is no
        /// longer than its root D:, and is rejected.
        /// </summary>
        public static string Normalize(string path)
        {
            if (string.IsNullOrWhiteSpace(path) || !Path.IsPathRooted(path) ||
                Path.GetPathRoot(path).Length < 3)
                throw new ArgumentException("Choose a full folder path, such as D:\\Research\\ThermoFAST.");
            string full = Path.GetFullPath(path).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            if (full.Length <= Path.GetPathRoot(Path.GetFullPath(path)).TrimEnd('\\', '/').Length)
                throw new ArgumentException("Choose a dedicated ThermoFAST folder, rather than a drive or share root.");
            return full;
        }

        /// <summary>
        /// Refuses any folder that contains or lies inside the bootstrap file's folder or the
        /// application folder. With create set, the folder is made first; it must then exist, be
        /// listable and accept a new file.
        /// </summary>
        public string Validate(string path, bool create)
        {
            string full = Normalize(path);
            string appDirectory = AppDomain.CurrentDomain.BaseDirectory;
            if (Contains(full, Path.GetDirectoryName(ConfigurationFile)) ||
                Contains(Path.GetDirectoryName(ConfigurationFile), full) ||
                Contains(full, appDirectory) || Contains(appDirectory.TrimEnd('\\', '/'), full))
                throw new ArgumentException("Choose a data folder separate from the application and its configuration.");
            if (create) Directory.CreateDirectory(full);
            if (!Directory.Exists(full))
                throw new DirectoryNotFoundException("The user data folder is unavailable: " + full);
            // Reading the first entry makes a folder that cannot be listed fail here rather than
            // later.
            using (IEnumerator<string> enumerator = Directory.EnumerateFileSystemEntries(full).GetEnumerator())
                enumerator.MoveNext();
            // A positive write probe catches a folder that cannot be written to.
            string probe = Path.Combine(full, ".thermofast-write-" + Guid.NewGuid().ToString("N"));
            // CreateNew with a random name never overwrites an existing file, and DeleteOnClose
            // removes the probe when the stream is disposed.
            using (new FileStream(probe, FileMode.CreateNew, FileAccess.Write, FileShare.None,
                       bufferSize: 1, FileOptions.DeleteOnClose)) { }
            return full;
        }

        /// <summary>
        /// Expects parent to be full already and without a trailing separator; only child is
        /// expanded. With parent D:\Data, the child D:\Data\Runs matches but D:\Data2 does not,
        /// because the prefix must be followed by a separator.
        /// </summary>
        internal static bool Contains(string parent, string child)
        {
            string path = Path.GetFullPath(child).TrimEnd('\\', '/');
            return string.Equals(parent, path, StringComparison.OrdinalIgnoreCase) ||
                   path.StartsWith(parent + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase);
        }

        public void Save(string directory) => Save(directory, null);

        /// <summary>
        /// Writes the whole setting to a uniquely named file beside the bootstrap file first. It
        /// then swaps that file in with File.Replace, or File.Move on a first save, so the
        /// bootstrap file is replaced only by a completely written file.
        /// </summary>
        internal void Save(string directory, UserDataFolderChange pending)
        {
            directory = Normalize(directory);
            Directory.CreateDirectory(Path.GetDirectoryName(ConfigurationFile));
            string temporary = ConfigurationFile + "." + Guid.NewGuid().ToString("N") + ".tmp";
            try
            {
                var options = new JsonSerializerOptions { WriteIndented = true };
                string json = pending == null
                    ? JsonSerializer.Serialize(new { userDataDirectory = directory }, options)
                    : JsonSerializer.Serialize(new { userDataDirectory = directory,
                        pendingChange = new { directory = Normalize(pending.Directory), transfer = pending.Transfer.ToString() } }, options);
                File.WriteAllText(temporary, json + Environment.NewLine);
                if (File.Exists(ConfigurationFile))
                    File.Replace(temporary, ConfigurationFile, destinationBackupFileName: null, ignoreMetadataErrors: true);
                else
                    File.Move(temporary, ConfigurationFile);
            }
            finally
            {
                // Removes the temporary file if writing or swapping failed and left it behind.
                if (File.Exists(temporary)) File.Delete(temporary);
            }
        }

        // Shared read lets several instances run together, while FileShare.None is an exclusive
        // window in which no other application instance may open a session.
        internal FileStream OpenSession(FileShare share)
        {
            // The handle is held on a separate .session file, opened read-only, and lasts until
            // the returned stream is disposed.
            Directory.CreateDirectory(Path.GetDirectoryName(ConfigurationFile));
            return new FileStream(ConfigurationFile + ".session", FileMode.OpenOrCreate, FileAccess.Read, share);
        }

        /// <summary>
        /// Returns an open shared session that the caller keeps while it uses directory. With no
        /// pending change, the first shared handle is returned unchanged. Otherwise that handle is
        /// dropped so an exclusive one can be tried, and notice carries any message for the user.
        /// </summary>
        internal FileStream StartSession(out string directory, out UserDataFolderChange pending, out string notice)
        {
            notice = null;
            FileStream session = OpenSession(FileShare.Read);
            try
            {
                directory = Read(out pending);
                if (pending == null) return session;

                session.Dispose();
                FileStream exclusive;
                try { exclusive = OpenSession(FileShare.None); }
                catch (IOException) // Another instance holds a session, so the folder cannot change now.
                {
                    session = OpenSession(FileShare.Read);
                    // Read again, because the file may have changed while no session was held.
                    directory = Read(out pending);
                    if (pending != null) notice = "Close other ThermoFAST windows, then reopen ThermoFAST to change the data folder.";
                    return session;
                }

                using (exclusive)
                {
                    // Read again under the exclusive handle, because another instance may have
                    // applied or replaced the pending change before this one got the handle.
                    directory = Read(out pending);
                    if (pending != null)
                    {
                        try
                        {
                            // Apply returns true when originals were left in the old folder;
                            // either way the new folder is in use once it returns.
                            if (UserDataMigration.Apply(this, directory, pending))
                                notice = "ThermoFAST switched to the new data folder, but some originals remain in:\n" + directory;
                            directory = pending.Directory;
                            pending = null;
                        }
                        catch (Exception exception) when (IsStorageError(exception))
                        {
                            // On a storage error, directory keeps the current folder and pending
                            // keeps the change that was not applied.
                            notice = "ThermoFAST is still using the current data folder. You can update the pending change in Preferences.\n\n" + exception.Message;
                        }
                    }
                }
                // The exclusive handle is closed by now, so a fresh shared session is opened and
                // returned.
                return OpenSession(FileShare.Read);
            }
            catch
            {
                session.Dispose();
                throw;
            }
        }

        /// <summary>
        /// The exception types treated as storage failures are caught and reported; any other
        /// exception keeps propagating.
        /// </summary>
        public static bool IsStorageError(Exception exception) =>
            exception is IOException || exception is UnauthorizedAccessException || exception is ArgumentException ||
            exception is NotSupportedException || exception is JsonException || exception is SecurityException;
    }

    /// <summary>
    /// Applies a pending folder change. It validates both paths and plans the whole source tree,
    /// then copies it to the destination with rollback and saves the new setting. For a move, it
    /// afterwards removes verified source files and then the emptied source folders.
    /// </summary>
    internal static class UserDataMigration
    {
        internal static bool HasData(string directory) => Directory.EnumerateFileSystemEntries(directory).Any();

        /// <summary>
        /// Rejects a destination inside the source, or the reverse. Passing every ancestor of both
        /// paths through GetAttributes stops the transfer before anything is copied if an ancestor
        /// is unreadable or linked.
        /// </summary>
        internal static void ValidatePaths(string source, string destination)
        {
            if (UserDataLocation.Contains(source, destination) || UserDataLocation.Contains(destination, source))
                throw new IOException("Choose a folder outside the current data folder and its parent folders.");
            foreach (string root in new[] { source, destination })
                for (string current = root; current != null; current = Path.GetDirectoryName(current)) GetAttributes(current);
        }

        /// <summary>
        /// Returns true only when a move left something in the source folder. None validates and
        /// saves the new folder without touching data, and Copy leaves the source intact and
        /// returns false.
        /// </summary>
        internal static bool Apply(UserDataLocation location, string source, UserDataFolderChange change)
        {
            string destination = change.Directory;
            if (change.Transfer == UserDataTransfer.None)
            {
                location.Save(location.Validate(destination, false));
                return false;
            }
            ValidatePaths(source, destination);
            location.Validate(destination, false);
            var folders = new List<string>();
            var files = new List<string>();
            // The full plan is built before any write, so a conflict anywhere in the tree fails
            // with nothing copied.
            Plan(source, destination, "", folders, files);

            var copiedFolders = new List<string>();
            var copiedFiles = new List<string>();
            bool removedSourceMetadata;
            try
            {
                foreach (string folder in folders)
                {
                    string target = Path.Combine(destination, folder);
                    FileAttributes? attributes = GetAttributes(target);
                    // The destination is checked again just before writing because it may have
                    // changed since planning. Existing folders are reused, and only the folders
                    // created here are recorded for rollback.
                    CheckDestination(target, attributes, true);
                    if (attributes == null)
                    {
                        Directory.CreateDirectory(target);
                        copiedFolders.Add(target);
                    }
                }
                foreach (string file in files)
                {
                    string from = Path.Combine(source, file);
                    string to = Path.Combine(destination, file);
                    GetAttributes(from);
                    // Each file is copied under a random name in its target folder; CreateNew
                    // reserves that name and the path is recorded first, so rollback can remove a
                    // partial copy.
                    string temporary = Path.Combine(Path.GetDirectoryName(to),
                        ".thermofast-copy-" + Guid.NewGuid().ToString("N"));
                    using (var input = new FileStream(from, FileMode.Open, FileAccess.Read, FileShare.Read))
                    {
                        using (new FileStream(temporary, FileMode.CreateNew, FileAccess.Write,
                                   FileShare.None)) { }
                        copiedFiles.Add(temporary);
                        File.Copy(from, temporary, overwrite: true);
                        // File.Move fails if the final name now exists, so a file that appeared
                        // after planning is never overwritten; the rollback entry is then switched
                        // to the final name.
                        File.Move(temporary, to);
                        copiedFiles[copiedFiles.Count - 1] = to;
                    }
                }
                // The new folder is saved only after every file is in place, and a failure while
                // saving also rolls the copy back.
                location.Save(destination);
            }
            catch (Exception exception) when (UserDataLocation.IsStorageError(exception))
            {
                // Files are removed before folders, so each created folder is empty when it is
                // deleted. If anything remains, the error says where; otherwise the original
                // exception is rethrown.
                bool filesRemoved = RemoveInReverse(copiedFiles, DeleteCopiedFile);
                bool directoriesRemoved = RemoveInReverse(copiedFolders, Directory.Delete);
                if (!filesRemoved || !directoriesRemoved)
                    throw new IOException(exception.Message + "\nSome copied items remain in " + destination + ".", exception);
                throw;
            }
            // From here the bootstrap file already names the destination, so failures while
            // removing source files only leave originals behind.
            if (change.Transfer != UserDataTransfer.Move) return false;

            bool preserved = false;
            using (var sha256 = System.Security.Cryptography.SHA256.Create())
            foreach (string file in files)
            {
                string from = Path.Combine(source, file);
                string to = Path.Combine(destination, file);
                try
                {
                    GetAttributes(from);
                    GetAttributes(to);
                    // FileShare.Delete on the source stream is what lets File.Delete remove the
                    // file while the stream is still open.
                    using (var input = new FileStream(from, FileMode.Open, FileAccess.Read,
                               FileShare.Read | FileShare.Delete))
                    using (var copyStream = new FileStream(to, FileMode.Open, FileAccess.Read, FileShare.Read))
                    {
                        // A source file is deleted only when its length and SHA-256 hash equal
                        // those of its copy; a mismatch or a storage error keeps it and marks the
                        // result.
                        if (input.Length == copyStream.Length && sha256.ComputeHash(input).SequenceEqual(sha256.ComputeHash(copyStream)))
                            File.Delete(from);
                        else
                            preserved = true;
                    }
                }
                catch (Exception exception) when (UserDataLocation.IsStorageError(exception))
                {
                    preserved = true;
                }
            }
            // Source folders are deleted in reverse plan order, children before parents; a folder
            // still holding a kept file cannot be deleted and counts as incomplete.
            removedSourceMetadata = RemoveInReverse(folders, relative => Directory.Delete(Path.Combine(source, relative)));
            if (preserved || !removedSourceMetadata) return true;
            // Reports true if the source root still holds anything, or if that cannot be checked.
            try { return HasData(source); }
            catch (Exception exception) when (UserDataLocation.IsStorageError(exception)) { return true; }
        }

        /// <summary>
        /// Clears the read-only attribute first, because File.Delete refuses read-only files; a
        /// path that is already gone counts as removed.
        /// </summary>
        private static void DeleteCopiedFile(string path)
        {
            FileAttributes? attributes = GetAttributes(path);
            if (attributes == null) return;
            if ((attributes.Value & FileAttributes.ReadOnly) != 0)
                File.SetAttributes(path, attributes.Value & ~FileAttributes.ReadOnly);
            File.Delete(path);
        }

        /// <summary>
        /// Walks the source tree depth first and appends relative paths, so each folder comes
        /// before its contents. A vanished or linked item throws before any copy starts, as does
        /// any existing item where a file goes or a non-folder where a folder goes. An existing
        /// destination folder is merged into.
        /// </summary>
        private static void Plan(string source, string destination, string relative,
            List<string> folders, List<string> files)
        {
            foreach (string child in Directory.EnumerateFileSystemEntries(Path.Combine(source, relative)))
            {
                string childRelative = Path.Combine(relative, Path.GetFileName(child));
                FileAttributes? childAttributes = GetAttributes(child);
                if (childAttributes == null) throw new IOException("An item disappeared during the transfer: " + child);
                bool isDirectory = (childAttributes.Value & FileAttributes.Directory) != 0;
                string target = Path.Combine(destination, childRelative);
                CheckDestination(target, GetAttributes(target), isDirectory);
                if (isDirectory)
                {
                    folders.Add(childRelative);
                    Plan(source, destination, childRelative, folders, files);
                }
                else files.Add(childRelative);
            }
        }

        private static void CheckDestination(string path, FileAttributes? attributes, bool isDirectory)
        {
            if (attributes != null && (!isDirectory || (attributes.Value & FileAttributes.Directory) == 0))
                throw new IOException("An item already exists at " + path + ". Choose another folder or resolve the conflict.");
        }

        /// <summary>
        /// Returns null when the path does not exist and throws for reparse points, so links and
        /// junctions are never followed or copied.
        /// </summary>
        private static FileAttributes? GetAttributes(string path)
        {
            FileAttributes attributes;
            try { attributes = File.GetAttributes(path); }
            catch (FileNotFoundException) { return null; }
            catch (DirectoryNotFoundException) { return null; }
            // UnauthorizedAccessException and other traversal failures intentionally propagate here:
            // the transfer must fail safely rather than treating an unreadable ancestor as absent.
            if ((attributes & FileAttributes.ReparsePoint) != 0)
                throw new IOException("The transfer cannot include linked or redirected items: " + path);
            return attributes;
        }

        /// <summary>
        /// Tries every removal from the last path to the first, even after failures, and reports
        /// whether all of them succeeded.
        /// </summary>
        private static bool RemoveInReverse(List<string> paths, Action<string> remove)
        {
            bool complete = true;
            for (int index = paths.Count - 1; index >= 0; index--)
                try { remove(paths[index]); }
                catch (Exception exception) when (UserDataLocation.IsStorageError(exception)) { complete = false; }
            return complete;
        }
    }
}
