using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading;
using System.Web;
using ApsCloud;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using Xunit;

namespace GarbeRen.Revit.Aps.Tests;

/// <summary>
/// The cloud jobs (sign in, browse hubs, upload and download files) through the client classes,
/// against the ApsCloud stand-in on 127.0.0.1. The sign-in state is static, so the tests run one
/// after another in this one class.
/// </summary>
public class ApsCloudClientTests : IDisposable
{
    private ApsCloudServer _cloud;
    private readonly List<APSErrorEventArgs> _errors = new List<APSErrorEventArgs>();
    private readonly string _dir = Path.Combine(Path.GetTempPath(), "aps-tests-" + Guid.NewGuid().ToString("N"));
    private readonly DataManagement _dm = new DataManagement();

    public ApsCloudClientTests()
    {
        Directory.CreateDirectory(_dir);
        TokenHandler.CurrentToken = null;
        OAuthHandler.User = null;
        DataManagement.APSError += OnError;
    }

    public void Dispose()
    {
        DataManagement.APSError -= OnError;
        _cloud?.Dispose();
        Directory.Delete(_dir, true);
    }

    private void OnError(object sender, APSErrorEventArgs e) => _errors.Add(e);

    private void StartCloud(int tokenLifetimeSeconds = 3600)
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();

        _cloud = new ApsCloudServer(port, tokenLifetimeSeconds);
        _cloud.Start();
        APSSettings.BaseUrl = _cloud.BaseUrl;
        APSSettings.ClientId = "garberen-tests";
        APSSettings.CallbackUrl = "http://localhost:8080/api/aps/callback/oauth";
    }

    /// <summary>
    /// What the user does in the sign-in browser: open the page and come back at the callback with a code.
    /// </summary>
    private static string ApproveSignIn(string authorizeUrl)
    {
        using (var client = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }))
        {
            var response = client.GetAsync(authorizeUrl).Result;
            Assert.StartsWith(APSSettings.CallbackUrl, response.Headers.Location.ToString());
            return HttpUtility.ParseQueryString(response.Headers.Location.Query)["code"];
        }
    }

    private static void SignIn() => new OAuthHandler(null, ApproveSignIn).Authorize();

    private TokenResponseModel Token => TokenHandler.CurrentToken;

    private (APSProject Project, APSFolder ProjectFiles) FirstProject()
    {
        var hub = new APSHub(_dm.GetHubs(Token).Data.Single());
        var project = new APSProject(hub.Id, _dm.GetProjects(Token, hub.Id).Data.Single());
        var top = new APSFolder(hub.Id, project.Id, _dm.GetProjectTopFolders(Token, hub.Id, project.Id).Data.Single());
        return (project, top);
    }

    /// <summary>
    /// The steps of APSTools.UploadItem: reserve storage, upload to the signed address, complete,
    /// then a first version or a new version of the item with the same name.
    /// </summary>
    private bool Upload(APSFolder folder, string filePath, string existingItemId = null)
    {
        string objectKey = _dm.GetObjectKey(Token, folder.ProjectId, folder.Id, Path.GetFileName(filePath));
        var signed = _dm.GetSignedS3URL(Token, objectKey);
        Assert.True(_dm.UploadFile(filePath, signed.Urls.First()));
        string objectId = _dm.CompleteUpload(Token, objectKey, signed.UploadKey);

        return existingItemId == null
            ? _dm.CreateFirstVersion(Token, folder.ProjectId, folder.Id, objectId, Path.GetFileName(filePath), true)
            : _dm.UpdateVersion(Token, folder.ProjectId, existingItemId, objectId, Path.GetFileName(filePath), true);
    }

    private List<APSItem> Items(APSFolder folder) =>
        _dm.GetItemsInFolder(Token, folder.ProjectId, folder.Id).Select(entry => new APSItem(folder.ProjectId, folder.Id, entry.Key, entry.Value)).ToList();

    private string Download(APSItem item)
    {
        string url = _dm.GetSignedS3URLForDownload(Token, Path.GetFileName(item.StorageId));
        Assert.True(_dm.DownloadFile(url, _dir, "downloaded" + Path.GetExtension(item.Name)));
        return File.ReadAllText(Path.Combine(_dir, "downloaded" + Path.GetExtension(item.Name)));
    }

    [Fact]
    public void SignIn_ThenBrowseHubsProjectsFoldersAndItems()
    {
        StartCloud();

        SignIn();

        Assert.True(new TokenHandler().IsTokenActive());
        Assert.Equal("Standin", OAuthHandler.User.FirstName);
        Assert.Equal("standin.user@example.com", OAuthHandler.User.EmailId);

        var (project, projectFiles) = FirstProject();
        Assert.Contains("bim360", project.Type);
        Assert.Equal("Project Files", projectFiles.Name);

        var entry = _dm.GetItemsInFolder(Token, project.Id, projectFiles.Id).Single();
        var model = new APSRevitCloudModel(project.Id, projectFiles.Id, entry.Key, entry.Value);
        Assert.Equal(APSFileType.Revit_CloudModel, model.FileExtension);
        Assert.Equal("Sample", model.NameWithoutExtension);
        Assert.True(Guid.TryParse(model.ModelGuid, out _) && Guid.TryParse(model.ProjectGuid, out _));
        Assert.Empty(_errors);
    }

    [Fact]
    public void SignIn_RefusedCode_LeavesUserSignedOut()
    {
        StartCloud();

        new OAuthHandler(null, url => ApproveSignIn(url) + "x").Authorize();

        Assert.Null(TokenHandler.CurrentToken);
        Assert.Null(OAuthHandler.User);
    }

    [Fact]
    public void UploadedFile_DownloadsBack_AndANewVersionReplacesIt()
    {
        StartCloud();
        SignIn();
        var (project, projectFiles) = FirstProject();
        var solved = new APSFolder(project.HubId, project.Id, _dm.CreateFolder(Token, project.HubId, project.Id, project.Type, projectFiles.Id, "Solved"));
        string file = Path.Combine(_dir, "GarbeRen.xml");

        File.WriteAllText(file, "<first/>");
        Assert.True(Upload(solved, file));
        var item = Items(solved).Single();
        Assert.Equal(("GarbeRen.xml", APSFileType.Other), (item.Name, item.FileExtension));
        Assert.Equal("<first/>", Download(item));

        File.WriteAllText(file, "<second/>");
        Assert.True(Upload(solved, file, item.Id));
        Assert.Equal(2, _dm.GetItemsInFolder(Token, project.Id, solved.Id)[item.Id].Count);
        Assert.Equal("<second/>", Download(Items(solved).Single()));
        Assert.Empty(_errors);
    }

    [Fact]
    public void FolderByName_LooksDeeperOnlyForAllDirectories_AndATakenNameConflicts()
    {
        StartCloud();
        SignIn();
        var (project, projectFiles) = FirstProject();
        var level1 = _dm.CreateFolder(Token, project.HubId, project.Id, project.Type, projectFiles.Id, "OptionSets");
        var level2 = _dm.CreateFolder(Token, project.HubId, project.Id, project.Type, level1.Id, "A01");

        Assert.Null(_dm.GetFolderByName(Token, project.HubId, project.Id, projectFiles.Id, "A01", SearchOption.TopDirectoryOnly));
        Assert.Equal(level2.Id, _dm.GetFolderByName(Token, project.HubId, project.Id, projectFiles.Id, "A01", SearchOption.AllDirectories).Id);
        Assert.Empty(_errors);

        Assert.Null(_dm.CreateFolder(Token, project.HubId, project.Id, project.Type, projectFiles.Id, "OptionSets"));
        Assert.Equal(HttpStatusCode.Conflict, _errors.Single().StatusCode);
    }

    [Fact]
    public void ExpiredToken_IsRefused_UntilRefreshed_AndASpentRefreshTokenSignsOut()
    {
        StartCloud(tokenLifetimeSeconds: 2);
        SignIn();
        var tokenHandler = new TokenHandler();
        var first = TokenHandler.CurrentToken;
        Thread.Sleep(2100);

        Assert.False(tokenHandler.IsTokenActive());
        Assert.Null(_dm.GetHubs(Token));
        Assert.Equal(HttpStatusCode.Unauthorized, _errors.Single().StatusCode);

        tokenHandler.RefreshToken();
        Assert.True(tokenHandler.IsTokenActive());
        Assert.NotNull(_dm.GetHubs(Token));

        TokenHandler.CurrentToken = first;
        tokenHandler.RefreshToken();
        Assert.Null(TokenHandler.CurrentToken);
    }

    [Fact]
    public void DeletedItem_IsGone_AndMissingItemsAreNotFound()
    {
        StartCloud();
        SignIn();
        var (project, projectFiles) = FirstProject();
        string file = Path.Combine(_dir, "User.xml");
        File.WriteAllText(file, "<user/>");
        Assert.True(Upload(projectFiles, file));
        var item = Items(projectFiles).Single(i => i.Name == "User.xml");

        Assert.True(_dm.DeleteItem(Token, project.Id, item.Id));
        Assert.DoesNotContain(Items(projectFiles), i => i.Name == "User.xml");
        Assert.Empty(_errors);

        Assert.False(_dm.DeleteItem(Token, project.Id, item.Id));
        Assert.Null(_dm.GetSignedS3URLForDownload(Token, "missing.rvt"));
        Assert.All(_errors, e => Assert.Equal(HttpStatusCode.NotFound, e.StatusCode));
        Assert.Equal(2, _errors.Count);
    }
}
