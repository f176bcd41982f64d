/*
 * Holds the outcome of a login: a success flag, error text, an offline flag, a token and a cached
 * entry.
 */
using CalmeFen.Libs;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using CalmeFen.POS.Core.Services;

namespace CalmeFen.POS.Model
{
    public class LoginResponse
    {

        public bool result;

        public string error;

        public bool offline { get; set; }

        public string token { get; set; }

        public LoginCacheService.LoginCacheEntry cacheEntry { get; set; }

    }
}
