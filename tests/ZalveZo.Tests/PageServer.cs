/*
 * Runs the activation site for the page tests and reads it like a browser. PageServer copies the
 * site's pages and bin, adds the test assembly and a Seats.aspx page into a temp folder, then runs
 * start.sh with that folder in its environment. It takes the base URL from the script's output,
 * and Dispose runs the script's stop before deleting the folder. Browser keeps one cookie session:
 * it fetches the page once, then posts its hidden fields back with chosen pairs. Each response
 * replaces Html, and Alert, Text and Rows read from the current Html with regular expressions.
 */
namespace ZalveZo.Tests
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Net.Http;
    using System.Text.RegularExpressions;

    /// <summary>
    /// Serves a copy of the page's site (plus Seats.aspx, see SeatsPage) through ZalveZo/start.sh:
    /// the licence-server stand-in, fastcgi-mono-server4 and nginx on 127.0.0.1.
    /// </summary>
    public sealed class PageServer : IDisposable
    {
        /// <summary>
        /// The temp folder holds both the site and the run folders that are passed to the script.
        /// The Guid keeps each server's folder apart.
        /// </summary>
        readonly string script, temp = Path.Combine(Path.GetTempPath(), "zalvezo-tests-" + Guid.NewGuid().ToString("N"));
        public readonly string BaseUrl;

        public PageServer()
        {
            // The test assembly's own folder (Location may be a shadow copy).
            string self = new Uri(typeof(PageServer).Assembly.CodeBase).LocalPath, root = Path.GetDirectoryName(self);
            while (!File.Exists(Path.Combine(root, "BackEnd.sln"))) root = Path.GetDirectoryName(root);
            // The walk up from the assembly's folder stops at the first folder containing
            // BackEnd.sln, and the sources and start.sh are found from there.
            string src = Path.Combine(root, "ZalveZo", "src"), site = Path.Combine(temp, "site");
            script = Path.Combine(root, "ZalveZo", "start.sh");

            // bin is created first because the next copies write into it.
            Directory.CreateDirectory(Path.Combine(site, "bin"));
            foreach (var name in new[] { "Default.aspx", "Global.asax", "web.config" })
                File.Copy(Path.Combine(src, name), Path.Combine(site, name));
            foreach (var file in Directory.GetFiles(Path.Combine(src, "bin")))
                File.Copy(file, Path.Combine(site, "bin", Path.GetFileName(file)));
            // Seats.aspx inherits ZalveZo.Tests.SeatsPage, so the site needs this assembly in its
            // bin.
            File.Copy(self, Path.Combine(site, "bin", "ZalveZo.Tests.dll"));
            // Seats.aspx is Default.aspx with only its Inherits attribute rewritten, so both pages
            // use the same markup.
            File.WriteAllText(Path.Combine(site, "Seats.aspx"),
                File.ReadAllText(Path.Combine(src, "Default.aspx")).Replace("Inherits=\"ZalveZo.Default\"", "Inherits=\"ZalveZo.Tests.SeatsPage\""));

            // Run with no arguments starts the site and prints its page URL. Removing
            // "Default.aspx" turns a URL ending in "/Default.aspx" into a base URL ending in "/".
            BaseUrl = Run("").Trim().Replace("Default.aspx", "");
        }

        string Run(string args)
        {
            // The script path is quoted so that a path with spaces stays one argument to bash.
            var start = new ProcessStartInfo("bash", "\"" + script + "\" " + args) { UseShellExecute = false, RedirectStandardOutput = true };
            start.EnvironmentVariables["ZALVEZO_SITE"] = Path.Combine(temp, "site");
            start.EnvironmentVariables["ZALVEZO_RUN"] = Path.Combine(temp, "run");
            // These variables point the script at this fixture's site and run folders.
            start.EnvironmentVariables["ZALVEZO_NOBUILD"] = "1";
            using (var p = Process.Start(start))
            {
                // Standard output is read to its end before WaitForExit, so a full pipe cannot
                // block the script while this process waits.
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output;
            }
        }

        public void Dispose()
        {
            // The servers are stopped before their site folder is deleted.
            Run("stop");
            Directory.Delete(temp, true);
        }
    }

    /// <summary>One user's browser on the page: keeps the session cookie and posts the page's hidden fields back.</summary>
    public sealed class Browser
    {
        /// <summary>
        /// The cookie container carries the session cookie from one request to the next.
        /// </summary>
        readonly HttpClient http = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() });
        readonly string url;

        public Browser(string url)
        {
            this.url = url;
            // The constructor's GET fills Html, so Post always has hidden fields to start from.
            Html = Send(null);
        }

        public string Html { get; private set; }

        /// <summary>Submits the form with the given name/value pairs added to its hidden fields.</summary>
        public Browser Post(params string[] fields)
        {
            // The pattern only matches hidden inputs written with type, name, id and value in that
            // order. Values are HTML-decoded because they are posted back as plain form data.
            var form = Regex.Matches(Html, "<input type=\"hidden\" name=\"([^\"]+)\" id=\"[^\"]*\" value=\"([^\"]*)\"").Cast<Match>()
                .ToDictionary(m => m.Groups[1].Value, m => WebUtility.HtmlDecode(m.Groups[2].Value));
            // fields holds name and value pairs, so its length must be even. A given name replaces
            // the hidden field of the same name.
            for (int i = 0; i < fields.Length; i += 2) form[fields[i]] = fields[i + 1];
            Html = Send(new FormUrlEncodedContent(form));
            return this;
        }

        string Send(HttpContent body)
        {
            var response = body == null ? http.GetAsync(url).Result : http.PostAsync(url, body).Result;
            string html = response.Content.ReadAsStringAsync().Result;
            // A failing status throws with the code and the response body, so a server error shows
            // its page in the test output.
            if (!response.IsSuccessStatusCode) throw new HttpRequestException((int)response.StatusCode + ": " + html);
            return html;
        }

        /// <summary>
        /// The first alert("...") in Html is read, and Regex.Unescape turns escapes such as \" back
        /// into characters. With no alert, this gives an empty string.
        /// </summary>
        public string Alert => Regex.Unescape(Regex.Match(Html, "alert\\(\"(.*?)\"\\);").Groups[1].Value);

        /// <summary>
        /// The text runs from the element with this id up to the next tag. With no such element,
        /// this gives an empty string.
        /// </summary>
        public string Text(string id) => WebUtility.HtmlDecode(Regex.Match(Html, "id=\"" + id + "\"[^>]*>([^<]*)<").Groups[1].Value);

        /// <summary>The seats grid's data rows, each as "user|id|database".</summary>
        public List<string> Rows => Regex.Matches(Regex.Match(Html, "id=\"Wizard1_GridView1\".*?</table>", RegexOptions.Singleline).Value,
                "<tr[^>]*>\\s*<td.*?</tr>", RegexOptions.Singleline).Cast<Match>()
            .Select(r => string.Join("|", Regex.Matches(r.Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast<Match>().Skip(1)
                .Select(c => WebUtility.HtmlDecode(Regex.Replace(c.Groups[1].Value, "<[^>]+>", "")).Trim()))).ToList();
    }
}
