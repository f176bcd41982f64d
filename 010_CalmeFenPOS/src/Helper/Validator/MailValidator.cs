using System.Text.RegularExpressions;

namespace CalmeFen.POS.Helper.Validator
{
    /// <summary>
    /// Checks the form of an e-mail address. An empty address passes; whether one is required is
    /// decided by the caller.
    /// </summary>
    public class MailValidator
    {
        public bool EsValido(string mail)
        {
            if (string.IsNullOrEmpty(mail))
                return true;

            // One '@', no spaces, and a dot in the domain: "ana@mail.com" passes, "ana@mail" does not.
            return Regex.IsMatch(mail.Trim(), @"^[^@\s]+@[^@\s]+\.[^@\s]+$");
        }
    }
}
