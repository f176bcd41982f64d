using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using CalmeFen.POS.Avalonia.ViewModels;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.Tests;
using Xunit;

// The core keeps its context, configuration and database in static singletons.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CalmeFen.POS.Avalonia.Tests;

public class LoginTests : IDisposable
{
    private readonly CentralServerFixture server = new CentralServerFixture();

    public LoginTests()
    {
        // A fresh local folder per test, started as the program starts, its shipped configuration
        // pointed at the stand-in's port.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), "pos-" + Guid.NewGuid()));
        App.Start(App.LocalFolder());
        string file = FileSystemManager.GetCacheFileName(ConfigurationService.CacheKey, SingletonPOS<Context>.Instance);
        File.WriteAllText(file, File.ReadAllText(file).Replace("http://127.0.0.1:5080", server.Url));
    }

    public void Dispose() => server.Dispose();

    private static async Task<bool> Login(LoginViewModel vm)
    {
        bool loggedIn = false;
        vm.LoggedIn += () => loggedIn = true;
        await vm.LoginCommand.ExecuteAsync(null);
        return loggedIn;
    }

    [Fact]
    public async Task LogsInSyncsAndFindsTheSucursal()
    {
        var vm = new LoginViewModel { UserName = "cajero", Password = "cajero123" };

        bool loggedIn = await Login(vm);
        Assert.Null(vm.ErrorMessage);
        Assert.True(loggedIn);
        Assert.Equal(1, vm.SucursalId);
        Assert.Equal(1, vm.UserId);
    }

    [Fact]
    public async Task WrongPasswordShowsTheError()
    {
        var vm = new LoginViewModel { UserName = "cajero", Password = "mala" };

        Assert.False(await Login(vm));
        Assert.Equal("No se pudo verificar usuario/contraseña.", vm.ErrorMessage);
    }

    [Fact]
    public async Task WithTheServerDownTheOfflinePromptLogsInWithTheLastLogin()
    {
        Assert.True(await Login(new LoginViewModel { UserName = "cajero", Password = "cajero123" }));
        server.Stop();
        var prompt = new Prompt();

        // The user name comes from the last login; the prompt's credentials are what count.
        var vm = new LoginViewModel { OfflineLoginPrompt = prompt };
        Assert.Equal("cajero", vm.UserName);
        bool loggedIn = await Login(vm);
        Assert.True(prompt.Asked);
        Assert.Null(vm.ErrorMessage);
        Assert.True(loggedIn);
    }

    private sealed class Prompt : IOfflineLoginPrompt
    {
        public bool Asked;

        public Task<OfflineLoginPromptResult> RequestCredentialsAsync(OfflineLoginPromptRequest request, CancellationToken cancellationToken)
        {
            Asked = true;
            return Task.FromResult(new OfflineLoginPromptResult { UserName = "cajero", Password = "cajero123" });
        }
    }
}
