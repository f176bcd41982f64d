/*
 * Carries one sales delivery-note line: a quantity, a unit-type description, and a material's
 * supplier code and description. There are no JSON attributes, so the property names are used as
 * they stand. The instance key is the unit-type description, and the other IInstance methods throw
 * NotImplementedException.
 */
namespace CalmeFen.POS.Model 
{
    using System;

    using Interfaces;

    public class DetalleRemitoDeVentaBMK : IInstance
    {
    
        public decimal? DERV_CANTIDAD { get; set; }


        public string TIUN_DESCRIPCION { get; set; }


        public string MATE_PROV_CODIGO { get; set; }


        public string MATE_DESCRIPCION { get; set; }

        public long? id { get; set; }

        public string entityName => "DETALLE_REMITO_VENTA";

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        public InstanceKey key { get { return new InstanceKey(entityName, TIUN_DESCRIPCION); } }

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        public void FillFromDynamics(IContext context, object data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }
    }
}
