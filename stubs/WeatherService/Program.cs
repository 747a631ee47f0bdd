// Stand-in for the remote forecast XML service, which can't be had here. It answers
// GET /weather/local/<city code>?...&dayf=N on 127.0.0.1 (port 8091 unless given as the first argument)
// with the city's current icon and its first N days from cities.xml, each dated from today.
using System.Globalization;
using System.Net;
using System.Xml.Linq;

var port = args.Length > 0 ? args[0] : "8091";
var cities = XDocument.Load(Path.Combine(AppContext.BaseDirectory, "cities.xml")).Root!;
var listener = new HttpListener();
listener.Prefixes.Add($"http://127.0.0.1:{port}/weather/local/");
listener.Start();
Console.WriteLine($"Forecast service stand-in on http://127.0.0.1:{port}/weather/local/");
var english = CultureInfo.InvariantCulture;
while (true)
{
    var context = listener.GetContext();
    var code = Uri.UnescapeDataString(context.Request.Url!.Segments[^1]);
    var city = cities.Elements("city").FirstOrDefault(c => (string?)c.Attribute("code") == code);
    if (city == null)
    {
        context.Response.StatusCode = 404;
        context.Response.Close();
        continue;
    }
    int.TryParse(context.Request.QueryString["dayf"], out var count);
    var days = city.Elements("day").Take(count).Select((day, i) =>
    {
        var date = DateTime.Today.AddDays(i);
        return new XElement("day",
            new XAttribute("d", i), new XAttribute("t", date.ToString("dddd", english)), new XAttribute("dt", date.ToString("MMM d", english)),
            new XElement("hi", (string?)day.Attribute("hi")),
            new XElement("low", (string?)day.Attribute("low")),
            new XElement("part", new XAttribute("p", "d"),
                new XElement("icon", (string?)day.Attribute("dicon")),
                new XElement("t", (string?)day.Attribute("dt")),
                new XElement("wind", new XElement("s", (string?)day.Attribute("wind"))),
                new XElement("ppcp", (string?)day.Attribute("ppcp")),
                new XElement("hmid", (string?)day.Attribute("hmid"))),
            new XElement("part", new XAttribute("p", "n"),
                new XElement("icon", (string?)day.Attribute("nicon")),
                new XElement("t", (string?)day.Attribute("nt"))));
    });
    var weather = new XElement("weather",
        new XElement("cc", new XElement("icon", (string?)city.Attribute("cc"))),
        new XElement("dayf", days));
    context.Response.ContentType = "text/xml; charset=utf-8";
    weather.Save(context.Response.OutputStream);
    context.Response.Close();
}
