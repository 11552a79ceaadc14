/*
 * Feeds RSS and Atom text straight into NewsFeeds.ParseFeed with a fixed source, then checks the
 * channel title and language, each item's fields as normalised strings, and that input with no
 * feed root or no readable XML throws.
 */
using System.Xml;
using DalbeTor.Services;
using Xunit;

namespace DalbeTor.Tests;

public class NewsFeedsTests
{
    /// <summary>
    /// Feed supplies the host for relative item links; Lang differs from the RSS channel's
    /// language, so the first test shows which one wins.
    /// </summary>
    private static readonly NewsSource Src = new() { Name = "Test", Lang = "ne", Feed = "https://news.example/feed" };

    [Fact]
    public void ParsesRss()
    {
        const string rss = """
            <?xml version="1.0"?>
            <rss version="2.0" xmlns:media="http://search.yahoo.com/mrss/" xmlns:content="http://purl.org/rss/1.0/modules/content/">
              <channel><title>Khabar</title><language>en-us</language>
                <item><title>First &amp; foremost</title><link>/a/1</link>
                  <description>&lt;p&gt;Hello &lt;b&gt;world&lt;/b&gt;&lt;/p&gt;</description>
                  <pubDate>Tue, 03 Jun 2025 09:15:00 +0545</pubDate>
                  <media:thumbnail url="https://img.example/1.jpg"/></item>
                <item><title>Second</title><link>https://news.example/a/2</link>
                  <content:encoded><![CDATA[<p>x</p><img class="w" src="https://img.example/2.png?a=1&amp;b=2">]]></content:encoded>
                  <pubDate>Mon, 02 Jun 2025 18:00:00 GMT</pubDate></item>
              </channel>
            </rss>
            """;
        var (title, lang, items) = NewsFeeds.ParseFeed(rss, Src);
        Assert.Equal("Khabar", title);
        // The channel's en-us wins over the source's ne and is cut to its primary subtag.
        Assert.Equal("en", lang);
        Assert.Equal(2, items.Count);
        Assert.Equal("First & foremost", items[0].Title);
        // The relative link /a/1 is resolved against the host of Src.Feed.
        Assert.Equal("https://news.example/a/1", items[0].Link);
        // The description is entity-decoded, then its tags are dropped, leaving only the text.
        Assert.Equal("Hello world", items[0].Excerpt);
        // 09:15 at +05:45 is 03:30 UTC, written with a Z.
        Assert.Equal("2025-06-03T03:30:00Z", items[0].Date);
        Assert.Equal("https://img.example/1.jpg", items[0].Image);
        Assert.Equal("2025-06-02T18:00:00Z", items[1].Date);
        // With no thumbnail, the image comes from the img src inside content:encoded, with &amp;
        // decoded to &.
        Assert.Equal("https://img.example/2.png?a=1&b=2", items[1].Image);
        Assert.Equal("Test", items[1].Source);
    }

    [Fact]
    public void ParsesAtom()
    {
        const string atom = """
            <feed xmlns="http://www.w3.org/2005/Atom" xml:lang="ne">
              <title>Atom news</title>
              <entry><title type="html">Entry one</title>
                <link rel="enclosure" type="image/jpeg" href="https://img.example/e.jpg"/>
                <link rel="alternate" href="https://news.example/e1"/>
                <updated>2025-06-01T10:00:00+02:00</updated>
                <summary>Short text</summary></entry>
            </feed>
            """;
        var (title, lang, items) = NewsFeeds.ParseFeed(atom, Src);
        Assert.Equal("Atom news", title);
        Assert.Equal("ne", lang);
        var e = Assert.Single(items);
        // The alternate link becomes Link, and the image enclosure becomes Image.
        Assert.Equal("https://news.example/e1", e.Link);
        Assert.Equal("https://img.example/e.jpg", e.Image);
        Assert.Equal("2025-06-01T08:00:00Z", e.Date);
        Assert.Equal("Short text", e.Excerpt);
    }

    [Fact]
    public void RejectsWhatIsNoFeed()
    {
        // Well-formed XML whose root is neither rss nor feed gives FormatException; markup the XML
        // reader cannot read gives an XmlException or a subtype, which ThrowsAny accepts.
        Assert.Throws<FormatException>(() => NewsFeeds.ParseFeed("<html><body>hi</body></html>", Src));
        Assert.ThrowsAny<XmlException>(() => NewsFeeds.ParseFeed("<!DOCTYPE html><html><body><br></body></html>", Src));
    }
}
