Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit

''' <summary>
''' Requests the WebMeteo site that the README's start command serves on 127.0.0.1:8080, whose
''' Web.config asks the forecast service stand-in for 3 days of the city FRXX0076.
''' </summary>
Public Class WeatherControlTests
    Private Shared ReadOnly Client As New HttpClient() With {.BaseAddress = New Uri("http://127.0.0.1:8080/"), .Timeout = TimeSpan.FromMinutes(2)}

    ''' <summary>The text of each label of the DataList items whose id ends with the name.</summary>
    Private Shared Function Labels(html As String, name As String) As String()
        Return Regex.Matches(html, "id=""\w+_" & name & "_\d+"">([^<]*)<").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Shared Function Images(html As String, name As String) As String()
        Return Regex.Matches(html, "id=""\w+_" & name & "_\d+"" src=""([^""]*)"" alt=""([^""]*)""").Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value).ToArray()
    End Function

    <Fact>
    Public Async Function PageListsTheConfiguredDaysInFrenchAndCelsius() As Task
        Dim html = Await Client.GetStringAsync("WebForm1.aspx")
        Dim french As New CultureInfo("fr-FR")
        Dim dates = Labels(html, "LabelDate")
        Assert.Equal(3, dates.Length)
        For i = 0 To 2
            Dim expected = DateTime.Today.AddDays(i).ToString("dddd d MMMM yyyy", french)
            Assert.True(String.Compare(expected, dates(i), french, CompareOptions.IgnoreCase Or CompareOptions.IgnoreNonSpace) = 0, dates(i) & " <> " & expected)
        Next
        Assert.Equal({"10°C", "8°C", "6°C"}, Labels(html, "LabelTempMax"))
        Assert.Equal({"5°C", "3°C", "0°C"}, Labels(html, "LabelTempMin"))
        Assert.Equal({"65", "88", "71"}, Labels(html, "LabelHumidite"))
        Assert.Equal({"./WeatherIncons/28.png Mostly Cloudy", "./WeatherIncons/12.png Rain", "./WeatherIncons/30.png Partly Cloudy"}, Images(html, "ImageTempMeteoJour"))
        Assert.Equal({"./WeatherIncons/27.png Mostly Cloudy", "./WeatherIncons/11.png Showers", "./WeatherIncons/29.png Partly Cloudy"}, Images(html, "ImageTempMeteoNuit"))

        ' A postback sends the page's hidden fields back and gets the same days.
        Dim fields = Regex.Matches(html, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        Dim response = Await Client.PostAsync("WebForm1.aspx", New FormUrlEncodedContent(fields))
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal(dates, Labels(Await response.Content.ReadAsStringAsync(), "LabelDate"))
    End Function

    ''' <summary>
    ''' Serves the site's own page from a folder whose Web.config names a city that the service
    ''' doesn't know.
    ''' </summary>
    <Fact>
    Public Async Function UnknownCityShowsTheErrorAndNoForecast() As Task
        Dim site = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src")
        Dim folder = Path.Combine(site, "test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            File.WriteAllText(Path.Combine(folder, "Web.config"), "<configuration><appSettings><add key=""CodeVilleMeteo"" value=""XXXX0000"" /></appSettings></configuration>")
            File.WriteAllText(Path.Combine(folder, "WebForm1.aspx"), File.ReadAllText(Path.Combine(site, "WebForm1.aspx")).Replace("Src=""", "Src=""~/"))
            Dim response = Await Client.GetAsync(Path.GetFileName(folder) & "/WebForm1.aspx")
            Dim html = Await response.Content.ReadAsStringAsync()
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Assert.Contains(">Chargement du document XML impossible.<br>Exception : The remote server returned an error: (404) Not Found.<", html)
            Assert.Empty(Labels(html, "LabelDate"))
        Finally
            Directory.Delete(folder, True)
            ' Mono restarts the site when a Web.config goes, and leaves a request sent while it
            ' unloads unanswered: ask until the site answers, so that the next test finds it up.
            For attempt = 1 To 30
                Try
                    Client.Send(New HttpRequestMessage(HttpMethod.Get, "WebForm1.aspx"), New CancellationTokenSource(TimeSpan.FromSeconds(10)).Token).Dispose()
                    Exit For
                Catch ex As OperationCanceledException
                End Try
            Next
        End Try
    End Function
End Class
