/*
 * Drives the add-in's cloud workflows against a local server started on a free loopback port for
 * each test. The workflows are OAuth sign-in, browsing hubs, projects and folders, uploads and
 * downloads, syncing the project XML files, exporting cloud models, pruning versions, and the
 * error flags. Because sign-in state and the error flags are static, the constructor clears the
 * token and user and reinstalls the XML state service before each test. StartCloud must run before
 * any APS call, because it points APSSettings at the server.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Web;
using ApsCloud;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Revit;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Models;
using Xunit;

namespace GarbeRen.Revit.Aps.Tests;

/// <summary>
/// The cloud jobs through APSTools and SettingTools, as the add-in calls them, against the ApsCloud
/// stand-in on 127.0.0.1. The sign-in state and the error flags are static, so the tests run one
/// after another in this one class.
/// </summary>
public class ApsCloudJobsTests : IDisposable
{
    /// <summary>
    /// This stays null until StartCloud runs, and Dispose stops the server only if one was started.
    /// </summary>
    private ApsCloudServer _cloud;
    private readonly string _dir = Path.Combine(Path.GetTempPath(), "aps-tests-" + Guid.NewGuid().ToString("N"));

    public ApsCloudJobsTests()
    {
        Directory.CreateDirectory(_dir);
        TokenHandler.CurrentToken = null;
        OAuthHandler.User = null;
        GarbeRenXml.garbeRenXmlStateService = new GarbeRenXmlStateService(); // as the add-in's start does
    }

    public void Dispose()
    {
        _cloud?.Dispose();
        Directory.Delete(_dir, true);
    }

    private void StartCloud(int tokenLifetimeSeconds = 3600)
    {
        // Binding to port 0 lets the OS choose a free port, and the listener is stopped at once so
        // the server can take that port.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();

        _cloud = new ApsCloudServer(port, tokenLifetimeSeconds);
        _cloud.Start();
        // Points the add-in's APS settings at the local server and sets a test client id.
        APSSettings.BaseUrl = _cloud.BaseUrl;
        APSSettings.ClientId = "garberen-tests";
    }

    /// <summary>
    /// What the user does in the sign-in browser: open the page and come back at the callback with a code.
    /// </summary>
    private static string ApproveSignIn(string authorizeUrl)
    {
        // Redirects are not followed, so the callback URL carrying the code stays in the Location
        // header.
        using (var client = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }))
        {
            var response = client.GetAsync(authorizeUrl).Result;
            Assert.StartsWith(OAuthHandler.APSCallback, response.Headers.Location.ToString());
            return HttpUtility.ParseQueryString(response.Headers.Location.Query)["code"];
        }
    }

    /// <summary>
    /// Signs in, then browses as the hubs browser does down to the project's top folder.
    /// </summary>
    private static (APSHub Hub, APSProject Project, APSFolder ProjectFiles) SignInAndBrowse()
    {
        // Authorize hands the authorize URL to ApproveSignIn and signs in with the code that comes
        // back.
        new OAuthHandler(null, ApproveSignIn).Authorize();
        // Each Single() makes the helper fail if the server offers more than one hub, project or
        // top folder.
        var hub = APSTools.GetAPSHubs().Single();
        var project = APSTools.GetAPSProjects(hub.Id).Single();
        return (hub, project, APSTools.GetProjectTopAPSFolders(hub.Id, project.Id).Single());
    }

    private string SaveCloudSelection(APSHub hub, APSProject project, APSFolder projectFiles)
    {
        string lspecfile = Path.Combine(_dir, "garberen.xml");
        // The hub, project and folder ids are saved as the cloud selection in garberen.xml, which
        // the settings sync reads back.
        GarbeRenXml.SaveAutodeskDocsSelHubSettings(lspecfile, hub.Id);
        GarbeRenXml.SaveAutodeskDocsSelProjectSettings(lspecfile, project.Id);
        GarbeRenXml.SaveAutodeskDocsSelFolderSettings(lspecfile, projectFiles.Id);
        return lspecfile;
    }

    [Fact]
    public void SignIn_ThenBrowseHubsProjectsFoldersAndItems()
    {
        StartCloud();

        // A code the service refuses leaves the user signed out.
        new OAuthHandler(null, url => ApproveSignIn(url) + "x").Authorize();
        Assert.Null(TokenHandler.CurrentToken);
        Assert.Equal(APSTools.NotAvailableContent, APSTools.GetUserInformation());

        var (_, project, projectFiles) = SignInAndBrowse();

        Assert.Equal("Standin User - standin.user@example.com", APSTools.GetUserInformation());
        Assert.Contains("bim360", project.Type);
        Assert.Equal(APSTools.MainFolder, projectFiles.Name);
        // The top folder's only item is a Revit cloud model, and its model and project GUIDs must
        // both parse.
        var model = Assert.IsType<APSRevitCloudModel>(APSTools.GetAPSItems(project.Id, projectFiles.Id).Single());
        Assert.Equal("Sample", model.NameWithoutExtension);
        Assert.True(Guid.TryParse(model.ModelGuid, out _) && Guid.TryParse(model.ProjectGuid, out _));
        Assert.False(APSTools.IsError());
    }

    [Fact]
    public void FileBesideTheSolvedModel_UploadsIntoItsOptionSetFolder_AndDownloadsBack()
    {
        StartCloud();
        var (hub, project, projectFiles) = SignInAndBrowse();
        // The path has the shape Lot12/<OptionSetsCategory>/A01/file, and the target cloud folder
        // is derived from it.
        var file = new FileInfo(Path.Combine(_dir, "Lot12", GarbeRenDefaults.OptionSetsCategory, "A01", "Lot12-A01.dwg"));
        file.Directory.Create();

        // The folders are made on the first file and found again on the next.
        string folderId = APSTools.GetTargetSolvedFolderId(file, hub.Id, project.Id, projectFiles.Id, SearchOption.TopDirectoryOnly);
        Assert.Equal(folderId, APSTools.GetTargetSolvedFolderId(file, hub.Id, project.Id, projectFiles.Id, SearchOption.TopDirectoryOnly));
        // A01 is nested below the top folder, so a top-level search misses it while the default
        // search finds it.
        Assert.Null(APSTools.GetAPSFolder(hub.Id, project.Id, projectFiles.Id, "A01", SearchOption.TopDirectoryOnly));
        Assert.Equal(folderId, APSTools.GetAPSFolder(hub.Id, project.Id, projectFiles.Id, "A01").Id);

        File.WriteAllText(file.FullName, "first");
        // Uploading the same file twice leaves one item. The download returning "second" shows
        // that the later upload became its current content.
        APSTools.AddItemToWorker(hub.Id, project.Id, folderId, file);
        File.WriteAllText(file.FullName, "second");
        APSTools.AddItemToWorker(hub.Id, project.Id, folderId, file);

        Assert.Equal("Lot12-A01.dwg", APSTools.GetAPSItems(project.Id, folderId).Single().Name);
        Assert.True(APSTools.DownloadItem(project.Id, folderId, file.FullName, "downloaded.dwg"));
        Assert.Equal("second", File.ReadAllText(Path.Combine(file.DirectoryName, "downloaded.dwg")));

        // A local file named like a cloud model gets no new version: the cloud model stays one.
        string local = Path.Combine(_dir, "Sample.rvt");
        File.WriteAllText(local, "local copy");
        // Sample.rvt matches the cloud model's name, so the upload reports true and the item stays
        // a cloud model.
        Assert.True(APSTools.UploadItem(project.Id, projectFiles.Id, local));
        Assert.IsType<APSRevitCloudModel>(APSTools.GetAPSItems(project.Id, projectFiles.Id).Single());

        // A folder name already taken is refused.
        Assert.Null(APSTools.CreateAPSFolder(hub.Id, project.Id, projectFiles.Id, GarbeRenDefaults.OptionSetsCategory));
        Assert.True(APSTools.IsConflict);
    }

    [Fact]
    public void ProjectXmlFiles_UploadAndDownloadBack_ThroughTheFolderChosenInTheSettings()
    {
        StartCloud();
        var (hub, project, projectFiles) = SignInAndBrowse();
        string lspecfile = SaveCloudSelection(hub, project, projectFiles);
        string userXml = GarbeRenDefaults.GetLspecfileUser(lspecfile);
        string historyXml = Path.Combine(_dir, "SolveHistory.xml");
        File.WriteAllText(userXml, "<user/>");
        File.WriteAllText(historyXml, "<history/>");

        Assert.True(SettingTools.CheckAutodeskDocsFolderSelection(lspecfile));
        // Uploads the project XML files into the folder saved in the settings.
        Assert.True(SettingTools.UploadXMLFiles(lspecfile, true, true, true, true, "", "", ""));
        File.Delete(userXml);
        File.Delete(historyXml);

        // With the fourth flag false, only the first three files are fetched, restoring the
        // deleted user and history files.
        Assert.True(SettingTools.DownloadXMLFiles(lspecfile, true, true, true, false, "", ""));
        Assert.Equal("<user/>", File.ReadAllText(userXml));
        Assert.Equal("<history/>", File.ReadAllText(historyXml));
        Assert.Equal(projectFiles.Id, GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile));

        // The pending Connect database was not there to upload, so it is missing in the cloud.
        Assert.False(SettingTools.DownloadXMLFiles(lspecfile, false, false, false, true, "", ""));
        Assert.False(File.Exists(Path.Combine(_dir, GarbeRenDefaults.ConnectPendingDatabaseFileName)));
    }

    [Fact]
    public void UploadCloudModel_SavesBothSolvedModelsAsCloudModelsInTheSolvedFolder()
    {
        StartCloud();
        var (hub, project, projectFiles) = SignInAndBrowse();
        string lspecfile = SaveCloudSelection(hub, project, projectFiles);
        Directory.CreateDirectory(Path.Combine(_dir, GarbeRenDefaults.SolvedCategory));
        foreach (string name in new[] { "A", "B" })
            File.WriteAllText(Path.Combine(_dir, GarbeRenDefaults.SolvedCategory, name + ".rvt"), "");
        var app = new UIApplication(new Application());
        var doc = app.Application.OpenDocumentFile(Path.Combine(_dir, "House.rvt"));
        // ExtApp's private static thisApp is filled by reflection before the export runs.
        typeof(ExtApp).GetField("thisApp", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, new ExtApp());

        // Queued as Upload (Cloud Model) queues them, uploaded as after a solve (no progress window).
        foreach (var model in APSTools.GetRevitModelFilesToUpload(new DirectoryInfo(_dir), true, null))
            APSTools.CloudModelUploadList.Enqueue(new SolveRevitItem(model) { lspecfile = lspecfile });
        // closeSolvedModel: false keeps the solved documents open, so the assertion can find them
        // among the application's documents.
        SolveTools.ExportSolvedCloudModel(lspecfile, app, doc, closeSolvedModel: false);

        string solved = APSTools.GetAPSFolder(hub.Id, project.Id, projectFiles.Id, GarbeRenDefaults.SolvedCategory).Id;
        Assert.Equal(new[] { "A", "B" }, app.Application.Documents.Cast<Document>().Where(d => d.IsModelInCloud && d.CloudFolderId == solved).Select(d => d.PathName).OrderBy(n => n));
    }

    [Fact]
    public void VersionLimit_DeletesAllButTheNewestSolvedVersions()
    {
        StartCloud();
        var (hub, project, projectFiles) = SignInAndBrowse();
        // The first call makes the folder Lot12, and a second call for the same job name makes
        // Lot12-lsV1.
        var solved = APSTools.CreateAPSJobFolder(hub.Id, project.Id, projectFiles.Id, "Lot12");
        Assert.Equal("Lot12-lsV1", APSTools.CreateAPSJobFolder(hub.Id, project.Id, projectFiles.Id, "Lot12").Name);
        foreach (string name in new[] { "Lot12.xml", "Lot12-lsV2.xml", "Lot12-lsV10.xml", "Other.xml" })
        {
            File.WriteAllText(Path.Combine(_dir, name), name);
            Assert.True(APSTools.UploadItem(project.Id, solved.Id, Path.Combine(_dir, name)));
        }

        // With a limit of 1, only Lot12-lsV10 survives from the Lot12 files. It outranks lsV2, so
        // versions are compared as numbers. Other.xml is not a Lot12 file and is left alone.
        Assert.True(APSTools.RemoveExcessAPSItems("", solved, 1));

        Assert.Equal(new[] { "Lot12-lsV10.xml", "Other.xml" }, APSTools.GetAPSItems(project.Id, solved.Id).Select(i => i.Name).OrderBy(n => n));
    }

    [Fact]
    public void VersionLimit_KeepsGoingPastANameEndingInADecimalNumber()
    {
        StartCloud();
        var (hub, project, projectFiles) = SignInAndBrowse();
        var solved = APSTools.CreateAPSJobFolder(hub.Id, project.Id, projectFiles.Id, "Lot12");
        // lsV2.5 ends in a decimal number, and the test expects pruning to still return true and
        // to keep Lot12-lsV2.xml.
        foreach (string name in new[] { "Lot12.xml", "Lot12-lsV2.xml", "Lot12-lsV2.5.xml" })
        {
            File.WriteAllText(Path.Combine(_dir, name), name);
            Assert.True(APSTools.UploadItem(project.Id, solved.Id, Path.Combine(_dir, name)));
        }

        Assert.True(APSTools.RemoveExcessAPSItems("", solved, 1));

        Assert.Contains("Lot12-lsV2.xml", APSTools.GetAPSItems(project.Id, solved.Id).Select(i => i.Name));
    }

    [Fact]
    public void MissingFolder_IsNotFound()
    {
        StartCloud();
        var (hub, project, _) = SignInAndBrowse();
        // A folder URN that the server does not know.
        string missing = "urn:adsk.wipprod:fs.folder:co.missing";

        Assert.False(APSTools.DownloadItem(project.Id, missing, Path.Combine(_dir, "garberen.xml")));
        Assert.True(APSTools.IsNotFound);

        // The settings' folder check tells the user (the WPF stand-in's message box throws).
        var shown = Assert.Throws<InvalidOperationException>(() => SettingTools.CheckSelectedAPSFolder(hub.Id, project.Id, missing));
        Assert.Contains("cannot be found", shown.Message);
        // The not-found flag stays set after the settings check.
        Assert.True(APSTools.IsNotFound);
    }

    [Fact]
    public void ExpiredToken_IsRefreshedOnTheNextCall_AndARefusedRefreshSignsOut()
    {
        // Tokens live two seconds, and the 2.1-second sleep lets the first one expire.
        StartCloud(tokenLifetimeSeconds: 2);
        SignInAndBrowse();
        var first = TokenHandler.CurrentToken;
        Thread.Sleep(2100);

        // The expired token is refreshed within this call, which succeeds with a new access token.
        Assert.NotNull(APSTools.GetAPSHubs());
        Assert.NotEqual(first.AccessToken, TokenHandler.CurrentToken.AccessToken);

        // A token the service no longer takes is refused.
        TokenHandler.CurrentToken = first;
        Assert.Null(APSTools.GetAPSHubs());
        Assert.True(APSTools.IsUnauthorized);
        Assert.Equal("Verify Authentication and try again.", APSTools.GetErrorMessage());

        // Its refresh token was spent by the refresh above: the user is signed out.
        TokenHandler.CurrentToken = new TokenResponseModel { AccessToken = first.AccessToken, RefreshToken = first.RefreshToken, ExpiresIn = 0 };
        Assert.Null(APSTools.GetAPSHubs());
        Assert.Null(TokenHandler.CurrentToken);
        Assert.True(APSTools.IsNotLoggedIn);
    }
}
