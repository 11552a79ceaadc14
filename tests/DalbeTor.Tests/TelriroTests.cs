/*
 * Checks two parsers: the update manifest must offer only a strictly newer version, and the
 * account API answer must become an account or null.
 */
using DalbeTor.Services;
using Xunit;

namespace DalbeTor.Tests;

public class TelriroTests
{
    [Fact]
    public void ManifestOffersOnlyNewerVersions()
    {
        const string m = """{"version":"1.4.0","url":"https://dl.example/setup.exe","sha256":"ab12","notes":"n"}""";
        var info = UpdateChecker.ParseManifest(m, "1.3.9");
        Assert.NotNull(info);
        Assert.Equal("https://dl.example/setup.exe", info!.Url);
        Assert.Equal("ab12", info.Sha256);
        Assert.Null(UpdateChecker.ParseManifest(m, "1.4.0"));
        // 1.4 counts as the same version as 1.4.0, and 1.10.0 compares numerically, above 1.4.0.
        Assert.Null(UpdateChecker.ParseManifest(m, "1.4"));
        Assert.Null(UpdateChecker.ParseManifest(m, "1.10.0"));
    }

    [Fact]
    public void AccountParsedFromApiAnswer()
    {
        const string json = """
            {"user":{"user_email":"ram@example.org","display_name":"Ram","user_nicename":"ram",
                     "avatar_urls":{"24":"https://a.example/24","96":"https://a.example/96"}}}
            """;
        var a = TelriroAccount.ParseAccount(json, "https://telriro.example");
        Assert.NotNull(a);
        Assert.Equal("ram@example.org", a!.Email);
        Assert.Equal("Ram", a.Name);
        Assert.Equal("ram", a.Nicename);
        // The largest avatar size is the one that is kept.
        Assert.Equal("https://a.example/96", a.Avatar);
        Assert.Equal("https://telriro.example", a.BaseUrl);
        // An answer with no user object gives null.
        Assert.Null(TelriroAccount.ParseAccount("""{"loggedIn":false}""", "https://telriro.example"));
    }
}
