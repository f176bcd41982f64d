namespace CalmeFen.POS.Avalonia.Views.Dialogs;

/// <summary>
/// User and password entered in a CredentialContent.
/// </summary>
public sealed class CredentialResult
{
    public string User { get; set; }

    public string Password { get; set; }
}
