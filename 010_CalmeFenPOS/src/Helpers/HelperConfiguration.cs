/*
 * Thin static front for configuration checks: each method forwards the given ClientConfiguration,
 * and for the DB variant also the context, to ConfigurationService and returns its result
 * unchanged.
 */
using System.Collections.Generic;
using System.Windows;
using CalmeFen.POS.App_GlobalResources;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Helper.Validator;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Helpers
{
    // this class will replace service method for configuration instance - conveniency.
    public static class HelperConfiguration
    {
        public static List<string> ValidateConfiguration(ClientConfiguration conf)
        {
            return ConfigurationService.ValidateConfiguration(conf);
        }

        public static List<string> ValidateConfigurationWithDB(ClientConfiguration conf, IContext context)
        {
            // Unlike ValidateConfiguration, this variant also receives a context, so the checks
            // can involve the database.
            return ConfigurationService.ValidateConfigurationWithDB(conf, context);
        }



        internal static bool CheckDbPath(ClientConfiguration conf)
        {
            return ConfigurationService.CheckDbPath(conf);
        }
    }
}
