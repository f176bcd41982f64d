/*
 * Data passed to and from the offline-login prompt: dialog text goes in, and entered credentials
 * or a cancel flag come out.
 */
namespace CalmeFen.POS.Core.Services
{
    public class OfflineLoginPromptRequest
    {
        public string Title { get; set; }
        public string Message { get; set; }
    }

    public class OfflineLoginPromptResult
    {
        public bool Cancelled { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
    }
}
