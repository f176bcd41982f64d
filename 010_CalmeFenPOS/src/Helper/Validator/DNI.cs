namespace CalmeFen.POS.Helper.Validator
{
    /// <summary>
    /// Checks a DNI: every non-digit is dropped and 7 or 8 digits remain, so "12.345.678" passes.
    /// </summary>
    public class DNI
    {
        private string numero;

        public DNI(string valor)
        {
            this.numero = valor ?? string.Empty;
        }

        public bool EsValido
        {
            get
            {
                int digitos = 0;
                foreach (char c in this.numero)
                {
                    if (c >= '0' && c <= '9')
                        digitos++;
                }
                return digitos == 7 || digitos == 8;
            }
        }
    }
}
