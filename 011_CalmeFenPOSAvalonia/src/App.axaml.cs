using System;
using System.Globalization;
using System.IO;
using System.Threading;
using Avalonia.Controls.ApplicationLifetimes;
using Avalonia.Markup.Xaml;
using Avalonia.Styling;
using CalmeFen.Libs;
using CalmeFen.Libs.Std;
using CalmeFen.POS.Avalonia.Services;
using CalmeFen.POS.Avalonia.Views;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Avalonia;

public partial class App : global::Avalonia.Application
{
    public override void Initialize()
    {
        AvaloniaXamlLoader.Load(this);
        // ControlThemes.Build replaces the Resources of the styles it fills, so it gets its own
        // collection.
        var styles = new Styles();
        CompiledAvaloniaXaml.ControlThemes.Build(null, styles);
        Styles.Add(styles);
        Resources.MergedDictionaries.Add(CompiledAvaloniaXaml.LayoutResourceLoader.CreateResources(null));
        RequestedThemeVariant = ThemePreferenceService.TryLoad() ?? ThemeVariant.Default;
    }

    public override void OnFrameworkInitializationCompleted()
    {
        Start(LocalFolder());
        if (ApplicationLifetime is IClassicDesktopStyleApplicationLifetime desktop)
        {
            desktop.MainWindow = new MainWindow();
        }
        base.OnFrameworkInitializationCompleted();
    }

    /// <summary>
    /// The POS's own folder (configuration, caches, logs, database).
    /// </summary>
    public static string LocalFolder()
    {
        return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData, Environment.SpecialFolderOption.Create), "CalmeFen", "POS");
    }

    /// <summary>
    /// What the core needs before login: culture, local folder and logs, the context and the
    /// client configuration as the singletons it reads, the application settings and the
    /// database manager. The shipped configuration is copied to the local folder on first start.
    /// </summary>
    public static void Start(string localFolder)
    {
        var culture = new CultureInfo("es-AR");
        Thread.CurrentThread.CurrentCulture = culture;
        Thread.CurrentThread.CurrentUICulture = culture;
        CultureInfo.DefaultThreadCurrentCulture = culture;

        CalmeFen.Libs.Application.encripted = true;
        Log.OutputConsole = false;
        FileSystemManager.encripted = true;

        Directory.CreateDirectory(Path.Combine(localFolder, "logs"));
        // The constructor makes it SingletonPOS<Context>.Instance.
        var context = new Context(localFolder);

        string configurationFile = FileSystemManager.GetCacheFileName(ConfigurationService.CacheKey, context);
        if (!File.Exists(configurationFile))
        {
            File.Copy(Path.Combine(AppContext.BaseDirectory, "client_configuration.json"), configurationFile);
        }

        if (ConfigurationService.TryLoad(context, out ClientConfiguration configuration))
        {
            SingletonPOS<ClientConfiguration>.SetInstance(configuration);
            context.schemaId = configuration.SchemaId;
            CalmeFen.Libs.Application.SetSettings(new CalmeFenAppSettings
            {
                DbEngine = configuration.DbEngine,
                MetaConnectionString = System.Configuration.ConfigurationManager.AppSettings["ConnectionString"],
            });
            DatabaseManager.ResetInstance();
            Log.wl("[App.Start] LocalFolder=" + localFolder + "; DatabasePath=" + DatabaseManager.Instance.GetDatabasePath(), 1, context, false);
        }
    }
}
