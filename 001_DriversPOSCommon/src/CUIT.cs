namespace DriversPOSCommon
{
    /// <summary>
    /// Checks a CUIT: strips every non-digit, then compares the eleventh digit with the check digit
    /// computed from the first ten.
    /// </summary>
    public class CUIT
    {
        private string numero;
        private string numeroSinGuiones;
        private bool? esValido;

        public CUIT(string valor)
        {
            this.numero = valor;
        }

        public bool EsValido
        {
            get
            {
                // The result is computed once and cached; later calls reuse it even if the value
                // would change.
                if (!this.esValido.HasValue)
                {
                    this.esValido = false;
                    // Any count of digits other than 11 makes the number invalid, without
                    // computing the check digit.
                    if (this.NumeroSinGuiones.Length == 11)
                    {
                        int num = this.EncontrarVerificador(this.NumeroSinGuiones);
                        this.esValido = this.NumeroSinGuiones[10].ToString() == num.ToString();
                    }
                }
                return this.esValido.Value;
            }
        }

        public string NumeroSinGuiones
        {
            get
            {
                // Keeps only the characters '0' to '9', so "20-12345678-3" becomes "20123456783".
                if (this.numeroSinGuiones == null)
                {
                    this.numeroSinGuiones = string.Empty;
                    if (this.numero.Length > 0)
                    {
                        foreach (char c in this.numero)
                        {
                            if (c > '/' && c < ':')
                                this.numeroSinGuiones += c.ToString();
                        }
                    }
                }
                return this.numeroSinGuiones;
            }
        }

        /// <summary>
        /// Weights are 5,4,3,2 for the first four digits and 7,6,5,4,3,2 for the next six. The sum
        /// is reduced mod 11 and subtracted from 11. A result of 11 maps to 0, and a result of 10
        /// is returned as is.
        /// </summary>
        private int EncontrarVerificador(string CUIT)
        {
            int num1 = 0;
            int num2 = 0;
            int num3 = 0;
            int num4 = 5;
            for (int index = 0; index < 10; ++index)
            {
                if (index == 4)
                    num4 = 11;
                // Subtracting 48 turns the ASCII digit into its numeric value. The caller must
                // pass at least ten digits.
                num2 = (int)CUIT[index];
                num2 = num2 - 48;
                num3 = num4 - index;
                num2 = num2 * num3;
                num1 += num2;
            }
            int num5 = num1 - 11 * (num1 / 11);
            int num6 = 11 - num5;
            if (num6 == 11)
                return 0;
            return num6;
        }
    }
}
