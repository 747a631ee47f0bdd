/*
 * Runs the Meteo web part on a live site and checks the HTML it renders. Tests either fetch the
 * home page or, through OwnPage, write a temporary page with chosen web part settings, fetch it
 * and delete it. Rows cuts the HTML into tables and rows, and tests check rows by position, so a
 * change in row order fails them.
 */
using System.Text.RegularExpressions;
using Xunit;

namespace Meteo.Tests;

/// <summary>
/// Requests the web part's example site that the README's start command serves on 127.0.0.1:8081,
/// whose city FRXX0076 the forecast service stand-in knows.
/// </summary>
public class WpMeteoTests
{
	/// <summary>
	/// One client serves every test, and its base address lets them pass relative paths.
	/// </summary>
	static readonly HttpClient Client = new() { BaseAddress = new Uri("http://127.0.0.1:8081/"), Timeout = TimeSpan.FromMinutes(2) };
	const string Resources = "/_wpresources/Meteo/";

	/// <summary>The rows of each web part's table on the page.</summary>
	static async Task<List<string[]>> Tables(string path) => Rows(await Client.GetStringAsync(path));

	/// <summary>
	/// Singleline lets the lazy match span line breaks. Each row keeps everything up to its closing
	/// tag, and the text after the last one is dropped, so
	/// "&lt;table&gt;&lt;tr&gt;a&lt;/tr&gt;&lt;tr&gt;b&lt;/tr&gt;&lt;/table&gt;" gives
	/// ["&lt;table&gt;&lt;tr&gt;a", "&lt;tr&gt;b"].
	/// </summary>
	static List<string[]> Rows(string html) => Regex.Matches(html, "<table.*?</table>", RegexOptions.Singleline)
		.Select(table => table.Value.Split("</tr>")[..^1]).ToList();

	/// <summary>Serves a page of the test's own, as the host would, holding the given web parts.</summary>
	static async Task<string> OwnPage(params string[] webParts)
	{
		// The page goes into the site folder four levels above the build output, and the GUID
		// gives each call its own file.
		var page = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "site", $"test-{Guid.NewGuid():N}.aspx");
		// Each settings string becomes the attributes of one web part, in order. Every web part
		// uses the forecast service on port 8091.
		File.WriteAllText(page, "<%@ Page %><%@ Register TagPrefix=\"wp\" Namespace=\"Meteo\" Assembly=\"Meteo\" %>" + string.Concat(webParts.Select(settings =>
			$"<wp:wpMeteo runat=\"server\" surl=\"http://127.0.0.1:8091/weather/local/\" {settings} />")));
		try
		{
			return await Client.GetStringAsync(Path.GetFileName(page));
		}
		finally
		{
			// The page is deleted even when the request throws.
			File.Delete(page);
		}
	}

	/// <summary>
	/// Each search starts where the previous part began, so two equal parts in a row can match the
	/// same place.
	/// </summary>
	static void AssertInOrder(string text, params string[] parts)
	{
		var at = 0;
		foreach (var part in parts)
		{
			at = text.IndexOf(part, at, StringComparison.Ordinal);
			Assert.True(at >= 0, $"'{part}' missing or out of order in {text}");
		}
	}

	[Fact]
	public async Task VerticalLayoutShowsTodayThenEachFollowingDay()
	{
		var rows = (await Tables("/"))[0];
		// Seven rows: today's heading and data, the forecast heading, two following days, the link
		// and the logo.
		Assert.Equal(7, rows.Length);
		Assert.Contains("Aujourd'hui", rows[0]);
		AssertInOrder(rows[1], Resources + "26.png", "Min: 5&#176;C<br>Max: 10&#176;C", "Humidité: 65%<br>Vent: 14 Km/h");
		Assert.Contains("Prévisions<br>", rows[2]);
		AssertInOrder(rows[3], Resources + "12.png", "Min: 3&#176;C<br>Max: 8&#176;C", "Humidité: 88%<br>Vent: 23 Km/h");
		AssertInOrder(rows[4], Resources + "30.png", "Min: 0&#176;C<br>Max: 6&#176;C", "Humidité: 71%<br>Vent: 10 Km/h");
		Assert.Contains("target=\"_blank\">Prévisions détaillées</a>", rows[5]);
		Assert.Contains(Resources + "TWClogo_32px.png", rows[6]);
	}

	[Fact]
	public async Task HorizontalLayoutShowsEveryDayOnOneRow()
	{
		var rows = (await Tables("/"))[1];
		Assert.Equal(4, rows.Length);
		AssertInOrder(rows[0], "Aujourd'hui<br>", "Prévision<br>");
		AssertInOrder(rows[1],
			Resources + "26.png", "Min: 5&#176;C<br>Max: 10&#176;C", "Humidité: 65%<br>Vent: 14 Km/h",
			Resources + "12.png", "Min: 3&#176;C<br>Max: 8&#176;C", "Humidité: 88%<br>Vent: 23 Km/h",
			Resources + "30.png", "Min: 0&#176;C<br>Max: 6&#176;C", "Humidité: 71%<br>Vent: 10 Km/h");
		Assert.Contains("Prévisions détaillées</a>", rows[2]);
		Assert.Contains(Resources + "TWClogo_32px.png", rows[3]);
	}

	[Fact]
	public async Task DayCountFrom1To5IsKeptAndOtherValuesFallBackTo2()
	{
		var tables = Rows(await OwnPage(new[] { 1, 5, 6, 0 }.Select(count => $"codeVilleMeteo=\"FRXX0076\" nombreJoursMeteo=\"{count}\"").ToArray()));
		// Each "height:40px" in a table is counted as one day.
		var days = tables.Select(rows => rows.Sum(row => Regex.Matches(row, "height:40px").Count)).ToArray();
		// Counts 6 and 0 both become 2.
		Assert.Equal([1, 5, 2, 2], days);
		Assert.DoesNotContain(tables[0], row => row.Contains("Prévisions<br>"));
		// Row 6 is the last of the four following-day rows.
		Assert.Contains(Resources + "14.png", tables[1][6]);
	}

	[Fact]
	public async Task SiteLinkKeepsTheWholeSetting()
	{
		var html = await OwnPage("codeVilleMeteo=\"FRXX0076\" siteMeteo=\"http://127.0.0.1/meteo de Paris\"");
		// The space in the link is kept.
		Assert.Contains("<a href=\"http://127.0.0.1/meteo de Paris\" target=\"_blank\">", html);
	}

	[Fact]
	public async Task UnknownCityShowsTheUnavailableMessage()
	{
		var rows = Rows(await OwnPage("codeVilleMeteo=\"XXXX0000\""))[0];
		// For an unknown city the forecast service answers 404, and the table then holds only the
		// message row.
		Assert.Contains("données météo indisponible", Assert.Single(rows));
	}
}
