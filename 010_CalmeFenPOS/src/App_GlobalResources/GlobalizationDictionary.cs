/*
 * Fixed Spanish texts, each a static read-only property whose getter returns the same literal on
 * every call. Callers read them like constants, with no lookup by culture or resource file.
 */
namespace CalmeFen.POS.App_GlobalResources
{
    /// <summary>
    /// Texts the presenters and helpers show.
    /// </summary>
    public static class GlobalizationDictionary
    {
        public static string Ingresar
        {
            get { return "Ingresar"; }
        }

        public static string DebeSeleccionarUnaOrden
        {
            get { return "Debe seleccionar una orden"; }
        }

        public static string SincronizarProductos
        {
            get { return "Sincronizar productos"; }
        }

        public static string ElMailIngresadoNoEsVálido
        {
            get { return "El mail ingresado no es válido"; }
        }
    }
}
