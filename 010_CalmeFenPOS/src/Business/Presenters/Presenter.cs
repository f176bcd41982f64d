using CalmeFen.Interfaces;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Models;

namespace CalmeFen.POS.Business.Presenters
{
    /// <summary>
    /// Clase base para todos los Presentadores (patrón MVP)
    /// </summary>
    public abstract class Presenter
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="view">La vista de la que se hará responsable el presentador</param>
        public Presenter(IView view)
        {
            // Context is taken from the view once here; presenters use it as their own context.
            this.View = view;
            this.Context = view.Context;
        }

        /// <summary>
        /// Vista de la que es responsable el presentador. Es la interfáz real que 
        /// implementa el formulario de una seguna presentación, como FrmLogin o FrmMantenimiento
        /// </summary>
        public IView View { get; private set; }

        /// <summary>
        /// Modelo que utiliza la vista
        /// </summary>
        public BaseModel Model { get; set; }

        /// <summary>
        /// Contexto propio de la vista
        /// </summary>
        public IContext Context { get; private set; }
        
        /// <summary>
        /// Inicializar los controles del formulario.
        /// Si se utiliza el patrón de inyección de control,
        /// el procesador central utiliza polimorfismo para inicializar
        /// la presentación.
        /// Si se utiliza el patrón de control de vista no pasivo,
        /// cada presenter ejecutará este método para inicializar cada vista.
        /// </summary>
        public void InitializeView()
        {
            // Order matters: controls are set up before data loads, defaults follow the data, and
            // Traducir runs last so texts are not overwritten.
            ConfigurarControles();
            CargarDatosIniciales();
            AsignarValoresPorDefecto();
            Traducir();
        }

        /// <summary>
        /// Mostrar información estática o que no depende de el modelo
        /// </summary>
        protected virtual void CargarDatosIniciales()
        {           
        }

        /// <summary>
        /// Informar a las vistas cuáles son los valores a mostrar
        /// </summary>
        protected abstract void CargarViewDesdeModel();

        /// <summary>
        /// Extraer de las vistas hacia el modelo cuales son los 
        /// valores a utilizar en la lógica de negocios
        /// </summary>
        protected abstract void CargarModelDesdeView();

        /// <summary>
        /// Realiza todas las configuraciones necesarias para que
        /// la vista cumpla su función. Por ejemplo, inicializar
        /// los elementos de combos o grillas.
        /// </summary>
        protected virtual void ConfigurarControles()
        {
        }

        /// <summary>
        /// Escribe las traducciones a las leyendas o elementos de la vista
        /// </summary>
        protected virtual void Traducir()
        {
        }

        /// <summary>
        /// Asigna valores por defecto a los controles de la vista
        /// </summary>
        protected virtual void AsignarValoresPorDefecto()
        {
        }

        /// <summary>
        /// Cierra la vista
        /// </summary>
        public virtual void Cerrar()
        {
            // Subclasses overriding this should call base so the view really closes.
            this.View.Close();
        }

        /// <summary>
        /// Cierra la vista cuando todos sus procesos son correctos o exitosos
        /// </summary>
        public void CerrarAceptando()
        {
            this.View.CloseAndAccept();
        }
    }
}
