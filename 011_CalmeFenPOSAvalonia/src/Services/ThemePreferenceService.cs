using System;
using System.IO;
using Avalonia.Styling;

namespace CalmeFen.POS.Avalonia.Services
{
	/// <summary>
	/// Persists the user-selected theme (light / dark / default) as plain
	/// text in the local AppData directory so the next launch starts with
	/// the same theme the user picked last time.
	/// </summary>
	public static class ThemePreferenceService
	{

		private static string FilePath =>
			Path.Combine(
				Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
				"CalmeFen", "POS", "theme.pref");

		public static ThemeVariant TryLoad()
		{

			try
			{
				// Null means no saved preference, and the caller picks the theme.
				if (!File.Exists(FilePath)) return null;

				string text = File.ReadAllText(FilePath).Trim();

				// Matching is case-sensitive and must use the same words that Save writes.
				return text switch
				{
					"Dark" => ThemeVariant.Dark,
					"Light" => ThemeVariant.Light,
					"Default" => ThemeVariant.Default,
					_ => null,
				};
			}
			catch
			{
				return null;
			}

		}

		public static void Save(ThemeVariant variant)
		{

			try
			{
				string dir = Path.GetDirectoryName(FilePath);

				if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);

				// Any variant other than Dark or Light, null included, is stored as Default.
				string text = variant == ThemeVariant.Dark ? "Dark"
						: variant == ThemeVariant.Light ? "Light"
						: "Default";

				File.WriteAllText(FilePath, text);
			}
			catch
			{
				// Persistence is best-effort; never crash the UI for it.
			}

		}

	}
}
