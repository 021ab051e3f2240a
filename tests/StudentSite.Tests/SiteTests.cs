/*
 * Integration tests for the student site over real HTTP. The Site fixture, shared by every test in
 * SiteTests, backs up the SQLite database and starts run-site.sh on a free loopback port. It then
 * waits for the home page, adds an admin row and logs its client in. Tests use that client, whose
 * cookies hold the session, to post forms carrying the anti-forgery token from the last page
 * fetched. Automatic redirects are off, so results are read from Location headers; Dispose stops
 * the site and restores the database.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

/// <summary>
/// Starts the site as the README does (run-site.sh: fastcgi-mono-server4 behind nginx) on a free
/// port, logs its client in as an admin, and leaves its database as it found it.
/// </summary>
public sealed class Site : IDisposable
{
    /// <summary>
    /// Five levels up from the test output folder to the site sources; the images folder and
    /// App_Data are read there.
    /// </summary>
    public static readonly string Folder = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(Site).Assembly.Location), "../../../../../src/StudentSite"));
    private static readonly string Database = Path.Combine(Folder, "App_Data", "Database1.sqlite");
    private readonly string saved = Path.GetTempFileName();
    /// <summary>
    /// Recorded at construction, so Dispose knows whether to restore the copy or delete a database
    /// the site created.
    /// </summary>
    private readonly bool databaseWasThere = File.Exists(Database);
    public readonly int Port;
    public readonly HttpClient Client;

    public Site()
    {
        if (databaseWasThere) File.Copy(Database, saved, true);
        // Binding port 0 lets the operating system pick a free port, which is released at once for
        // the site to take.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        Port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        Shell(Path.Combine(Folder, "run-site.sh"), Port.ToString());
        Client = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }) { BaseAddress = new Uri("http://127.0.0.1:" + Port) };
        // Polls up to 120 times at 500 ms, about a minute. Connection failures surface from
        // .Result as AggregateException and are ignored. A site that never answers shows up at the
        // login check below.
        for (int i = 0; i < 120; i++)
        {
            try { if (Client.GetAsync("/Home/Index").Result.StatusCode == HttpStatusCode.OK) break; } catch (AggregateException) { }
            Thread.Sleep(500);
        }
        // Adds the admin account the tests log in with, using the sqlite3 command line through
        // bash -c.
        Shell("-c", "'sqlite3 \"" + Database + "\" \"insert into AdmLogin(UserNameA, PasswordA) values (\\\"tester\\\", \\\"s3cret\\\")\"'");
        // A correct login redirects to admHome; anything else aborts the fixture.
        if (LogIn(Client, "s3cret") != "/Home/admHome") throw new Exception("the admin login failed");
    }

    public static string LogIn(HttpClient client, string password)
    {
        return Target(client.PostAsync("/Home/adminLogin1", Form("userName", "tester", "password", password)).Result);
    }

    /// <summary>A form body of name, value, name, value, …</summary>
    public static FormUrlEncodedContent Form(params string[] fields)
    {
        var pairs = new System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, string>>();
        // Fields must come in pairs; an odd count throws at fields[i + 1].
        for (int i = 0; i < fields.Length; i += 2) pairs.Add(new System.Collections.Generic.KeyValuePair<string, string>(fields[i], fields[i + 1]));
        return new FormUrlEncodedContent(pairs);
    }

    /// <summary>
    /// Resolves the Location header against a fixed base so relative and absolute redirects both
    /// yield a path, such as /Home/thanks.
    /// </summary>
    public static string Target(HttpResponseMessage redirect) => new Uri(new Uri("http://127.0.0.1"), redirect.Headers.Location).AbsolutePath;

    public static string Shell(string file, string args)
    {
        // The file is quoted as one argument; args go in unquoted so bash splits them.
        var info = new ProcessStartInfo("bash", "\"" + file + "\" " + args) { UseShellExecute = false, RedirectStandardOutput = true };
        using (var p = Process.Start(info)) { string output = p.StandardOutput.ReadToEnd(); p.WaitForExit(); return output; }
    }

    public void Dispose()
    {
        Shell(Path.Combine(Folder, "run-site.sh"), "stop " + Port);
        if (databaseWasThere) File.Copy(saved, Database, true);
        else File.Delete(Database);
        File.Delete(saved);
    }
}

public class SiteTests : IClassFixture<Site>
{
    private readonly HttpClient client;

    /// <summary>
    /// The class fixture means all tests here share one running site, one logged-in client and one
    /// database.
    /// </summary>
    public SiteTests(Site site) { client = site.Client; }

    private HttpResponseMessage Post(string path, params string[] fields)
    {
        // The token from the last Get goes first; it is empty before any page has been fetched.
        var withToken = new System.Collections.Generic.List<string> { "__RequestVerificationToken", token };
        withToken.AddRange(fields);
        return client.PostAsync(path, Site.Form(withToken.ToArray())).Result;
    }

    private string token = "";

    /// <summary>Gets a page and keeps the anti-forgery token of its first form.</summary>
    private string Get(string path)
    {
        string page = client.GetStringAsync(path).Result;
        // Only the first token on the page is kept; a page without one leaves token empty.
        token = Regex.Match(page, "__RequestVerificationToken\" type=\"hidden\" value=\"([^\"]*)\"").Groups[1].Value;
        return page;
    }

    /// <summary>
    /// Finds the row showing the name and the first update link after it; Singleline lets .*? cross
    /// lines. With no such row, int.Parse fails on an empty string. The call also refreshes token.
    /// </summary>
    private int IdOf(string name) => int.Parse(Regex.Match(Get("/Home/studentsList"), "<td>" + name + "</td>.*?/Home/update/(\\d+)", RegexOptions.Singleline).Groups[1].Value);

    [Fact]
    public void RegisteredStudentsAreListed()
    {
        // A successful registration redirects to thanks, and the list shows the four fields in
        // order.
        var added = Post("/Home/AddStudent", "Name", "Ravi", "FName", "Kumar", "Phone", "555-0101", "Email", "ravi@example.org");
        Assert.Equal("/Home/thanks", Site.Target(added));
        Assert.Contains("<td>Ravi</td><td>Kumar</td><td>555-0101</td><td>ravi@example.org</td>", Get("/Home/studentsList"));
    }

    [Fact]
    public void UpdateChangesTheRecordAndShowsTheList()
    {
        // Tests share one database, so each uses its own name to find its row.
        Post("/Home/AddStudent", "Name", "Sara", "FName", "Ali", "Phone", "555-0202", "Email", "sara@example.org");
        int id = IdOf("Sara");
        Assert.Contains("value=\"555-0202\"", Get("/Home/update/" + id));
        // The update form posts lower-case field names, unlike AddStudent.
        var updated = Post("/Home/updateConfirm/" + id, "name", "Sara A", "father", "Ali", "phone", "555-0999", "email", "sara@example.org");
        Assert.Equal("/Home/studentsList", Site.Target(updated));
        Assert.Contains("<td>Sara A</td><td>Ali</td><td>555-0999</td>", Get(Site.Target(updated)));
    }

    [Fact]
    public void DeleteRemovesTheRecordAndShowsTheList()
    {
        Post("/Home/AddStudent", "Name", "Omar", "FName", "Said", "Phone", "555-0303", "Email", "omar@example.org");
        int id = IdOf("Omar");
        // A GET does not delete: it gets 404 and the row stays. Only the POST below removes it.
        Assert.Equal(HttpStatusCode.NotFound, client.GetAsync("/Home/deleteStudent/" + id).Result.StatusCode);
        Assert.Contains("<td>Omar</td>", Get("/Home/studentsList"));
        var deleted = Post("/Home/deleteStudent/" + id);
        Assert.Equal("/Home/studentsList", Site.Target(deleted));
        Assert.DoesNotContain("<td>Omar</td>", Get(Site.Target(deleted)));
    }

    [Fact]
    public void AdminPagesTakeTheRightPasswordOnly()
    {
        // A second client has its own cookies, so it starts logged out.
        var visitor = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }) { BaseAddress = client.BaseAddress };
        foreach (string page in new[] { "studentsList", "admHome", "upload", "update/1" })
            Assert.Equal("/Home/adminLogin", Site.Target(visitor.GetAsync("/Home/" + page).Result));
        // A wrong password redirects back to the login page and leaves the client without access.
        Assert.Equal("/Home/adminLogin", Site.LogIn(visitor, "wrong"));
        Assert.Equal(HttpStatusCode.Redirect, visitor.GetAsync("/Home/studentsList").Result.StatusCode);
        Assert.Equal("/Home/admHome", Site.LogIn(visitor, "s3cret"));
        Assert.Equal(HttpStatusCode.OK, visitor.GetAsync("/Home/studentsList").Result.StatusCode);
    }

    [Fact]
    public void UploadedPicturesLandInImages()
    {
        string name = "upload-" + Guid.NewGuid().ToString("N");
        Get("/Home/upload");
        // One multipart post carries a .png part and an .aspx part under the same field name. Only
        // the .png is written to images, which is checked by its contents and removed afterwards.
        var form = new MultipartFormDataContent
        {
            { new StringContent(token), "__RequestVerificationToken" },
            { new StringContent("uploaded picture"), "files", name + ".png" },
            { new StringContent("<%= 1 %>"), "files", name + ".aspx" }
        };
        Assert.Equal(HttpStatusCode.OK, client.PostAsync("/Home/Save", form).Result.StatusCode);
        string stored = Path.Combine(Site.Folder, "images", name);
        Assert.Equal("uploaded picture", File.ReadAllText(stored + ".png"));
        File.Delete(stored + ".png");
        Assert.False(File.Exists(stored + ".aspx"));
    }

    [Fact]
    public void WebApiRouteAnswersUnderApi()
    {
        // A 404 carrying Web API's "No HTTP resource" message shows that /api is routed to Web API
        // rather than MVC, even though no students resource answers.
        var api = client.GetAsync("/api/students").Result;
        Assert.Equal(HttpStatusCode.NotFound, api.StatusCode);
        Assert.Contains("No HTTP resource was found", api.Content.ReadAsStringAsync().Result);
    }

    [Fact]
    public void PlainPagesAnswerWithTheirOwnContent()
    {
        // Pairs of page name and the h1 heading that page is expected to show.
        string[] pagesAndHeadings =
        {
            "Index", "Student Registration", "about", "About", "contact", "Contact", "timings", "Timings",
            "facilities", "Facilities", "studentLogin", "Student login", "stdHome", "Student home", "thanks", "Thank you"
        };
        for (int i = 0; i < pagesAndHeadings.Length; i += 2)
            Assert.Contains("<h1>" + pagesAndHeadings[i + 1] + "</h1>", Get("/Home/" + pagesAndHeadings[i]));
    }
}
