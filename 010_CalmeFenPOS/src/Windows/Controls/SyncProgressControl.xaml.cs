using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;
using DriversPOSCommon;

namespace CalmeFen.POS.Windows.Controls
{
    /// <summary>
    /// One row per entity being synchronised, with its progress and status. Its methods are
    /// called on the UI thread.
    /// </summary>
    public partial class SyncProgressControl : UserControl
    {
        private ObservableCollection<EntitySyncProgress> entidades = new ObservableCollection<EntitySyncProgress>();

        public SyncProgressControl()
        {
            InitializeComponent();
            lstEntidades.ItemsSource = entidades;
        }

        public void Clear()
        {
            entidades.Clear();
        }

        public void BeginEntity(string entityName)
        {
            Entidad(entityName).Status = "Sincronizando...";
        }

        public void UpdateEntity(string entityName, long totalProcessed, long totalRemote, int percent)
        {
            var entidad = Entidad(entityName);
            entidad.TotalProcessed = totalProcessed;
            entidad.TotalRemote = totalRemote;
            entidad.PercentComplete = percent;
            entidad.Status = totalProcessed + " / " + totalRemote;
        }

        public void CompleteEntity(string entityName)
        {
            var entidad = Entidad(entityName);
            entidad.PercentComplete = 100;
            entidad.IsCompleted = true;
            entidad.Status = "Completado";
        }

        /// <summary>
        /// The row of the entity, added at the end the first time it is named.
        /// </summary>
        private EntitySyncProgress Entidad(string entityName)
        {
            var entidad = entidades.FirstOrDefault(e => e.EntityName == entityName);
            if (entidad == null)
            {
                entidad = new EntitySyncProgress(entityName);
                entidades.Add(entidad);
            }
            return entidad;
        }
    }
}
