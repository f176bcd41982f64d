/*
 * Carries one access_token string, named to match its JSON key.
 */
namespace CalmeFen.POS.Model
{
    public class LoginResult
    {
        public string access_token { get; set; }
    }
}
