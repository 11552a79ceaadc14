/*
 * Exercises settings, search templates, internal URL handling, the BS calendar, suggestion
 * parsing, history, bookmarks, permissions, the password vault and the ad blocker. The services
 * share the App class's temporary DataDir and its one static Settings object, so files and flags
 * persist between tests. For that reason, a test clears a store before relying on its contents,
 * and it restores any shared flag it changes.
 */
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using DalbeTor;
using DalbeTor.Services;
using Xunit;

public class SettingsTests
{
    [Fact]
    public void PageChangeAppliesThroughSnapshotAndSurvivesSaveLoad()
    {
        // Non-default values here show that applying a snapshot keeps the keys the page did not
        // send.
        var s = new Settings { FirstRunDone = true, SuspendAfterSeconds = 120 };
        // What settings.set does: the page's keys merged over the current snapshot, then applied.
        var dict = JsonNode.Parse(JsonSerializer.Serialize(s.Snapshot()))!.AsObject();
        dict["Theme"] = "Dark";
        dict["SearchTemplate"] = SearchEngines.All[2].Template;
        s.ApplySnapshot(JsonSerializer.Deserialize<SettingsSnapshot>(dict.ToJsonString())!);
        // Only Theme changed; the suspend delay and first-run flag come through from the snapshot
        // untouched.
        Assert.Equal(("Dark", 120, true), (s.Theme, s.SuspendAfterSeconds, s.FirstRunDone));

        SettingsStore.Save(s);
        var back = SettingsStore.Load();
        // Comparing serialized JSON checks that every serialized property survives the save and
        // load.
        Assert.Equal(JsonSerializer.Serialize(s), JsonSerializer.Serialize(back));

        // A corrupt settings file loads as defaults instead of throwing, so Theme reads System
        // again.
        File.WriteAllText(Path.Combine(App.DataDir, "settings.json"), "{ not json");
        Assert.Equal("System", SettingsStore.Load().Theme);
    }

    [Fact]
    public void SearchTemplateEscapesQuery()
    {
        Assert.Contains(SearchEngines.All, e => e.Template == new Settings().SearchTemplate);
        Assert.All(SearchEngines.All, e => Assert.True(e.Template.Contains("{q}") && e.SuggestUrl.Contains("{q}")));
        // The query is trimmed, then space, & and ? become %20, %26 and %3F in the engine's {q}
        // slot.
        Assert.Equal("https://duckduckgo.com/?q=a%20b%26c%3Fd", SearchEngines.SearchUrl(SearchEngines.All[2].Template, " a b&c?d "));
    }
}

public class UrlHelperTests
{
    /// <summary>
    /// Each row gives a URL, the expected IsNewTab and IsIncognito results, and the URL Resolve
    /// should return, null for anything not internal.
    /// </summary>
    [Theory]
    [InlineData("https://telriro.newtab/index.html", true, false, "https://telriro.newtab/index.html")]
    [InlineData("https://niguro.newtab/index.html", true, false, "https://telriro.newtab/index.html")]
    [InlineData("https://telriro.newtab/incognito.html", false, true, "https://telriro.newtab/incognito.html")]
    [InlineData("https://telriro.pages/history.html", false, false, "https://telriro.pages/history.html")]
    [InlineData("https://niguro.pages/news.html?x=1", false, false, "https://telriro.pages/news.html")]
    [InlineData("telriro:history", false, false, "https://telriro.pages/history.html")]
    [InlineData("telriro://whatsnew", false, false, "https://telriro.pages/whatsnew.html")]
    [InlineData("niguro://settings/", false, false, "https://telriro.pages/settings.html")]
    [InlineData("https://example.com/telriro.pages/", false, false, null)]
    [InlineData("http://telriro.pages/history.html", false, false, null)]
    public void KnowsEveryInternalForm(string url, bool newTab, bool incognito, string? resolved)
    {
        Assert.Equal((newTab, incognito, resolved), (UrlHelper.IsNewTab(url), UrlHelper.IsIncognito(url), UrlHelper.Resolve(url)));
        // Store.IsInternalUrl must agree with UrlHelper on exactly the rows that resolve.
        Assert.Equal(resolved is not null, Store.IsInternalUrl(url));
        if (resolved is not null && !newTab && !incognito)
            Assert.Equal("niguro://" + resolved[22..^5] + "/", UrlHelper.InternalDisplay(url));
    }

    // The account broadcast goes to the Telriro pages and site only (www host included), never to a
    // foreign host that begins with "telriro.", and a tab with no URL yet is simply passed over.
    [Theory]
    [InlineData("https://telriro.pages/settings.html", true)]
    [InlineData("https://www.telriro.example/account/", true)]
    [InlineData("https://telriro.evil.example/", false)]
    [InlineData(null, false)]
    public void OnlyTelriroPagesAndSiteAreTelriro(string? url, bool telriro)
        => Assert.Equal(telriro, UrlHelper.IsTelriroUrl(url));
}

public class NepaliDateTests
{
    [Fact]
    public void ConvertsBsToAd()
    {
        // Checks the first day of three BS years, including one whose AD start moves by a day from
        // the year before.
        Assert.Equal((1920, 4, 13), NepaliDate.BsToAd(1977, 1, 1));
        Assert.Equal((2023, 4, 14), NepaliDate.BsToAd(2080, 1, 1));
        Assert.Equal((2024, 4, 13), NepaliDate.BsToAd(2081, 1, 1));
        // The year before the first converted one is out of range, and converting it throws
        // instead of guessing.
        Assert.False(NepaliDate.InRange(1976));
        Assert.Throws<ArgumentOutOfRangeException>(() => NepaliDate.BsToAd(1976, 12, 30));
    }
}

public class KeywordSuggestTests
{
    [Fact]
    public void ParsesOpenSearchSuggestions()
    {
        // Only non-blank string entries of the second array element are kept; the number and the
        // blank are dropped.
        Assert.Equal(new[] { "a", "b" }, KeywordSuggest.Parse("[\"q\",[\"a\",\" \",5,\"b\"]]"));
        // Seven suggestions are cut to six.
        Assert.Equal(6, KeywordSuggest.Parse("[\"q\",[\"1\",\"2\",\"3\",\"4\",\"5\",\"6\",\"7\"]]").Count);
        // Input that is not an array, or not JSON at all, yields an empty list rather than an
        // exception.
        Assert.Empty(KeywordSuggest.Parse("{\"q\":1}"));
        Assert.Empty(KeywordSuggest.Parse("not json"));
    }
}

public class StoreTests
{
    [Fact]
    public void HistoryIsNewestFirstWithoutDuplicatesOrInternalPages()
    {
        // History lives in DataDir and outlasts a test, so the test clears it before counting
        // entries.
        Store.ClearHistory();
        Store.AddHistory("A", "https://a.example/");
        Store.AddHistory("B", "https://b.example/");
        // Internal pages are not recorded.
        Store.AddHistory("", "https://telriro.pages/history.html");
        // Adding a URL again moves it to the front with the new title instead of adding a
        // duplicate.
        Store.AddHistory("A again", "https://a.example/");
        Assert.Equal(new[] { "A again", "B" }, Store.LoadHistory().Select(h => h.Title));
        // Shortcuts follow history order and are labelled by host.
        Assert.Equal(new[] { "a.example", "b.example" }, Store.LoadShortcuts().Select(s => s.Label));

        Store.DeleteHistory("https://a.example/");
        Assert.Equal("https://b.example/", Assert.Single(Store.LoadHistory()).Url);
        Store.ClearHistory();
        Assert.Empty(Store.LoadHistory());
    }

    [Fact]
    public void BookmarksAddOnceAndRemove()
    {
        Store.AddBookmark("X", "https://x.example/");
        // A second add with the same URL is ignored, so the first title stays; other tests'
        // bookmarks may exist, hence the Url filter.
        Store.AddBookmark("X twice", "https://x.example/");
        Assert.Equal("X", Assert.Single(Store.LoadBookmarks(), b => b.Url == "https://x.example/").Title);
        Store.RemoveBookmark("https://x.example/");
        Assert.DoesNotContain(Store.LoadBookmarks(), b => b.Url == "https://x.example/");
    }

    [Fact]
    public void PermissionsAreRememberedPerHostAndKind()
    {
        Store.ClearPermissions();
        Store.SetPermission("Camera", "Site.example", "allow");
        // Host matching ignores case, and the later setting replaces the earlier one for the same
        // kind and host.
        Store.SetPermission("Camera", "site.example", "deny");
        Store.SetPermission("Location", "site.example", "allow");
        Assert.Equal("deny", Store.GetPermission("Camera", "site.example"));
        Assert.Null(Store.GetPermission("Camera", "other.example"));
        // One entry for Camera and one for Location on the same host.
        Assert.Equal(2, Store.LoadPermissions().Count);

        // Setting ask removes the entry, so the lookup returns null.
        Store.SetPermission("Location", "site.example", "ask");
        Assert.Null(Store.GetPermission("Location", "site.example"));
        Store.ClearPermissions();
        Assert.Empty(Store.LoadPermissions());
    }
}

public class PasswordVaultTests
{
    [Fact]
    public void AddFindUpdateRevealDeleteAndNeverSave()
    {
        // DPAPI exists only on Windows (ProtectedData throws PlatformNotSupportedException elsewhere):
        // a reversible byte transform stands in for it so the vault's own logic and file round trip run.
        PasswordVault.Protect = PasswordVault.Unprotect = b => b.Select(x => (byte)(x ^ 0x5A)).ToArray();

        PasswordVault.Add("https://login.example/", "login.example", "ana", "pw1");
        // Lookup ignores case in the scheme and a trailing slash in the origin, and it matches by
        // user name.
        var e = PasswordVault.Find("HTTPS://login.example", "ana")!;
        Assert.Null(PasswordVault.Find("https://login.example", "bob"));
        // The file on disk holds the protected bytes, not the plain password.
        Assert.DoesNotContain("pw1", File.ReadAllText(Path.Combine(App.DataDir, "passwords.dat")));

        PasswordVault.Update(e.Id, null, "ana", "pw2");
        var r = PasswordVault.Reveal(e.Id)!;
        // Reveal gives the updated password and the origin without its trailing slash.
        Assert.Equal(("pw2", "login.example", "https://login.example"), (r.Password, r.Site, r.Origin));

        PasswordVault.SetPrefs(null, false, new List<string> { "https://never.example" }, null);
        // The first argument is null and Autofill still reads true, while OfferSave takes the
        // false that was passed.
        Assert.Equal((true, false), (PasswordVault.Prefs().Autofill, PasswordVault.Prefs().OfferSave));
        // Never-save matching also ignores case and a trailing slash.
        Assert.True(PasswordVault.IsNeverSave("https://NEVER.example/"));
        Assert.False(PasswordVault.IsNeverSave("https://login.example"));

        PasswordVault.Delete(e.Id);
        Assert.Empty(PasswordVault.List());
        Assert.Null(PasswordVault.Reveal(e.Id));
    }
}

public class AdBlockerTests
{
    [Fact]
    public void ParsesHostsListAndMatchesSuffixes()
    {
        // The blocker reads Data/blocklist.txt under the test's base directory, so the file is
        // written there first.
        var dir = Path.Combine(AppContext.BaseDirectory, "Data");
        Directory.CreateDirectory(dir);
        File.WriteAllText(Path.Combine(dir, "blocklist.txt"), string.Join("\n",
            "# comment", "0.0.0.0 Ads.Example.", "127.0.0.1\ttrack.example", "lonehost.example",
            "0.0.0.0 *.wild.example", "0.0.0.0 path.example/x", "0.0.0.0 port.example:80", "0.0.0.0 ads.example", ""));
        App.Settings.BlockAds = true;
        AdBlocker.EnsureLoaded();

        // Only hosts-file lines with an address count: Ads.Example. lowercased without its dot,
        // and track.example after a tab. The duplicate is counted once; the bare host and the
        // wildcard, path and port entries are rejected.
        Assert.Equal(2, AdBlocker.RuleCount);
        // A rule matches its host and any subdomain, but notads.example only shares a suffix, not
        // a label.
        Assert.True(AdBlocker.ShouldBlock("https://x.y.ads.example/a.js"));
        Assert.True(AdBlocker.ShouldBlock("https://TRACK.example/p"));
        Assert.False(AdBlocker.ShouldBlock("https://notads.example/"));
        Assert.False(AdBlocker.ShouldBlock("https://lonehost.example/"));
        Assert.False(AdBlocker.ShouldBlock("https://telriro.pages/history.html"));
        // With both ad and tracker blocking off nothing is blocked; the flags are then restored
        // because App.Settings is shared.
        App.Settings.BlockAds = App.Settings.BlockTrackers = false;
        Assert.False(AdBlocker.ShouldBlock("https://ads.example/"));
        App.Settings.BlockAds = App.Settings.BlockTrackers = true;
    }
}
