/*
 * Asks the user for login credentials while offline, asynchronously and cancellable through the
 * token.
 */
using System.Threading;
using System.Threading.Tasks;

namespace CalmeFen.POS.Core.Services
{
    public interface IOfflineLoginPrompt
    {
        Task<OfflineLoginPromptResult> RequestCredentialsAsync(OfflineLoginPromptRequest request, CancellationToken cancellationToken);
    }
}
