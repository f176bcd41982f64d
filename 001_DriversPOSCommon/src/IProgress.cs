/*
 * Progress callbacks. The base reports text with a percent, and the extension adds begin,
 * count-update and completion calls for each named entity.
 */
using System;

namespace DriversPOSCommon
{
    public interface IProgress
    {
        void InformProgress(string text, int percent);
    }

    public interface IProgressSincro : IProgress
    {
        void UpdateEntityProgress(string entityName, long totalProcessed, long totalRemote, int percent);
        void CompleteEntity(string entityName);
        void BeginEntity(string entityName);
    }
}
