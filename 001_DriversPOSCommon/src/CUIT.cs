/*
 * Checks an 11-digit tax number by its trailing check digit. NumeroSinGuiones keeps only the
 * digits of the input, EsValido compares the eleventh digit with the one EncontrarVerificador
 * derives from the first ten, and both results are cached after the first read.
 */
namespace DriversPOSCommon
{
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
                if (!this.esValido.HasValue)
                {
                    // Starts as false so that any length other than 11 stays invalid without
                    // computing a check digit.
                    this.esValido = false;
                    if (this.NumeroSinGuiones.Length == 11)
                    {
                        int verificador = this.EncontrarVerificador(this.NumeroSinGuiones);
                        this.esValido = this.NumeroSinGuiones[10].ToString() == verificador.ToString();
                    }
                }
                return this.esValido.Value;
            }
        }

        public string NumeroSinGuiones
        {
            get
            {
                if (this.numeroSinGuiones == null)
                {
                    this.numeroSinGuiones = string.Empty;
                    if (this.numero.Length > 0)
                    {
                        foreach (char c in this.numero)
                        {
                            // Keeps only '0' to '9'; hyphens, spaces and other characters are
                            // dropped.
                            if (c > '/' && c < ':')
                                this.numeroSinGuiones += c.ToString();
                        }
                    }
                }
                return this.numeroSinGuiones;
            }
        }

        private int EncontrarVerificador(string CUIT)
        {
            int suma = 0;
            int digito = 0;
            int peso = 0;
            int pesoMasIndice = 5;
            // The weights run 5,4,3,2 for indexes 0 to 3, then 7,6,5,4,3,2 for indexes 4 to 9. For
            // digits 2012345678 the sum is 148 and 148 mod 11 is 5, so the check digit is 6.
            for (int index = 0; index < 10; ++index)
            {
                if (index == 4)
                    pesoMasIndice = 11;
                digito = (int)CUIT[index];
                digito = digito - 48;
                peso = pesoMasIndice - index;
                digito = digito * peso;
                suma += digito;
            }
            int resto = suma - 11 * (suma / 11);
            // A remainder of 0 gives 11, which becomes 0. A remainder of 1 gives 10, which no
            // single digit matches, so EsValido is false.
            int verificador = 11 - resto;
            if (verificador == 11)
                return 0;
            return verificador;
        }
    }
}
