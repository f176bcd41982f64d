/*
 * Holds the application's connection strings, paths and switches as a plain property bag with no
 * behaviour, and describes a database server by name and credentials in DataServer.
 */
using CalmeFen.Interfaces;

namespace CalmeFen.Libs.Std
{
    /// <summary>
    /// Settings handed to Application.SetSettings; each one replaces the appSettings key it names.
    /// </summary>
    public class CalmeFenAppSettings
    {
        public string MetaConnectionString { get; set; }
        public string ReportViewerURL { get; set; }
        public string DataServers { get; set; }
        public string MetaAdministrators { get; set; }
        /// <summary>
        /// Engine selector from CalmeFen.Interfaces, used to choose the database implementation.
        /// </summary>
        public DbEngine DbEngine { get; set; }
        public string TscPath { get; set; }
        public string DefaultRootUrl { get; set; }
        /// <summary>
        /// A bool, so an unset value reads as false.
        /// </summary>
        public bool UseHangFire { get; set; }
        public string MetaPassword { get; set; }
        public string TimeZoneName { get; set; }
        public string LogFramework { get; set; }
        public string HangFireConnectionString { get; set; }
        public string AdminOperationsConnectionString { get; set; }
        public string ExcelImportBlobConnectionString { get; set; }
        public string ExcelImportBlobContainer { get; set; }
        /// <summary>
        /// An int, so an unset value reads as 0.
        /// </summary>
        public int MinValidationLevel { get; set; }
    }

    /// <summary>
    /// A plain triple of server name, user and password, with no behaviour of its own.
    /// </summary>
    public class DataServer
    {
        public string ServerName { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
    }
}
