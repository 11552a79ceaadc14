/*
 * Keeps saved logins and vault preferences in one file, passwords.dat, as JSON encrypted by the
 * Protect delegate and decrypted by Unprotect. Every read goes through Load, which decrypts and
 * deserializes the whole file again, so nothing is cached and each caller gets its own objects.
 * Every write goes through Change, which under one lock loads the document, applies an edit and
 * writes all of it back. Changing an object returned by List, Prefs, Find or Reveal therefore
 * saves nothing.
 */
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;

namespace DalbeTor.Services
{
    /// <summary>
    /// One saved login. Add sets Id to a GUID in 32 hex digits ("N" format), strips trailing
    /// slashes from Origin and stamps Updated in UTC.
    /// </summary>
    public class PasswordEntry
    {
        public string Id { get; set; } = "";
        public string Origin { get; set; } = "";
        public string Site { get; set; } = "";
        public string Username { get; set; } = "";
        public string Password { get; set; } = "";
        public DateTime Updated { get; set; }
    }

    /// <summary>
    /// The defaults (both switches on, empty lists) also apply when the vault is missing or
    /// unreadable. IsNeverSave compares NeverSave entries with SameOrigin.
    /// </summary>
    public class VaultPrefs
    {
        public bool Autofill { get; set; } = true;
        public bool OfferSave { get; set; } = true;
        public List<string> NeverSave { get; set; } = new();
        public List<string> NeverAutofill { get; set; } = new();
    }

    /// <summary>Saved logins and their prefs: one JSON document encrypted with DPAPI (current user) in App.DataDir.</summary>
    public static class PasswordVault
    {
        /// <summary>
        /// The JSON root. Its property names are the JSON keys, so renaming one makes existing
        /// files load that part as its default.
        /// </summary>
        private class VaultData
        {
            public List<PasswordEntry> Entries { get; set; } = new();
            public VaultPrefs Prefs { get; set; } = new();
        }

        /// <summary>
        /// Change calls Load while it already holds this lock, which works because a C# lock is
        /// re-entrant on the same thread.
        /// </summary>
        private static readonly object Lock = new();
        /// <summary>
        /// Unprotect needs the same entropy bytes as Protect. If this changes, existing files fail
        /// to decrypt and read as empty.
        /// </summary>
        private static readonly byte[] Entropy = Encoding.UTF8.GetBytes("DalbeTor.PasswordVault");
        private static string FilePath => Path.Combine(App.DataDir, "passwords.dat");

        // DPAPI exists on Windows only; the tests put a stand-in transform here.
        internal static Func<byte[], byte[]> Protect = b => ProtectedData.Protect(b, Entropy, DataProtectionScope.CurrentUser);
        /// <summary>
        /// With CurrentUser scope only the same Windows user can decrypt. A failure is caught in
        /// Load and gives an empty vault.
        /// </summary>
        internal static Func<byte[], byte[]> Unprotect = b => ProtectedData.Unprotect(b, Entropy, DataProtectionScope.CurrentUser);

        /// <summary>Every entry, passwords included (callers pick the fields they show).</summary>
        public static List<PasswordEntry> List() => Load().Entries.OrderBy(e => e.Site, StringComparer.OrdinalIgnoreCase).ToList();

        /// <summary>
        /// Returns a freshly loaded copy. Use SetPrefs to save changes.
        /// </summary>
        public static VaultPrefs Prefs() => Load().Prefs;

        /// <summary>Each null argument keeps its current value.</summary>
        public static void SetPrefs(bool? autofill, bool? offerSave, List<string>? neverSave, List<string>? neverAutofill) => Change(d =>
        {
            // The property pattern takes the value only when the nullable has one.
            if (autofill is { } a) d.Prefs.Autofill = a;
            if (offerSave is { } o) d.Prefs.OfferSave = o;
            // A list replaces the stored one whole, with no merging, so an empty list clears it.
            if (neverSave is not null) d.Prefs.NeverSave = neverSave;
            if (neverAutofill is not null) d.Prefs.NeverAutofill = neverAutofill;
        });

        /// <summary>
        /// Usernames match case-sensitively. If there are duplicates, the earliest added entry wins
        /// because Add appends.
        /// </summary>
        public static PasswordEntry? Find(string origin, string username) =>
            Load().Entries.FirstOrDefault(e => SameOrigin(e.Origin, origin) && e.Username == username);

        /// <summary>
        /// Always appends, even when Find would already match the same origin and username.
        /// </summary>
        public static void Add(string origin, string site, string username, string password) => Change(d =>
            d.Entries.Add(new PasswordEntry
            {
                Id = Guid.NewGuid().ToString("N"), Origin = origin.TrimEnd('/'), Site = site, Username = username,
                Password = password, Updated = DateTime.UtcNow
            }));

        /// <summary>A null site keeps the stored one.</summary>
        public static void Update(string id, string? site, string username, string password) => Change(d =>
        {
            // An unknown id changes nothing, but Change still rewrites the file.
            var e = d.Entries.FirstOrDefault(x => x.Id == id);
            if (e is null) return;
            if (site is not null) e.Site = site;
            e.Username = username; e.Password = password; e.Updated = DateTime.UtcNow;
        });

        public static void Delete(string id) => Change(d => d.Entries.RemoveAll(e => e.Id == id));

        public static PasswordEntry? Reveal(string id) => Load().Entries.FirstOrDefault(e => e.Id == id);

        public static bool IsNeverSave(string origin) => Load().Prefs.NeverSave.Any(n => SameOrigin(n, origin));

        private static bool SameOrigin(string a, string b) =>
            string.Equals(a.TrimEnd('/'), b.TrimEnd('/'), StringComparison.OrdinalIgnoreCase);

        /// <summary>A missing or unreadable vault reads as empty.</summary>
        private static VaultData Load()
        {
            lock (Lock)
            {
                try
                {
                    // Missing file, decryption failure or bad JSON all end in an empty vault. A
                    // JSON "null" body deserializes to null, which is why ?? is needed.
                    if (File.Exists(FilePath))
                        return JsonSerializer.Deserialize<VaultData>(Unprotect(File.ReadAllBytes(FilePath))) ?? new VaultData();
                }
                catch { }
                return new VaultData();
            }
        }

        private static void Change(Action<VaultData> edit)
        {
            lock (Lock)
            {
                var d = Load();
                edit(d);
                Directory.CreateDirectory(App.DataDir);
                // Overwrites the whole file on every change.
                File.WriteAllBytes(FilePath, Protect(JsonSerializer.SerializeToUtf8Bytes(d)));
            }
        }
    }
}
