/*
 * Internal contract for entities carrying a keep flag, remote id and sync state.
 */
namespace CalmeFen.POS.Model
{
    interface IWithKeep
    {
        bool keep { get; set; }
        long? remoteId { get; set; }
        bool sincronized { get; set; }
    }
}
