/*
 * Entry point that configures the Avalonia App with platform detection, the Inter font and trace
 * logging, then runs it as a desktop application.
 */
using System;
using Avalonia;

namespace CalmeFen.POS.Avalonia;

internal static class Program
{
    [STAThread]
    public static void Main(string[] args) => BuildAvaloniaApp().StartWithClassicDesktopLifetime(args);

    public static AppBuilder BuildAvaloniaApp()
        => AppBuilder.Configure<App>().UsePlatformDetect().WithInterFont().LogToTrace();
}
