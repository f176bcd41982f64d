/*
 * Deposit type built in code from an id and a description rather than read from JSON. The
 * description serves both as the ToString text shown in lists and as the instance key.
 */
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Business.Models
{
    public class TipoDeDepositoModel : BaseModel
    {
        public TipoDeDepositoModel(long id, string descripcion)
        {
            this.id = id;
            this.Descripcion = descripcion;
        }

        public string Descripcion { get; set; }
        public override string entityName { get { return "TIPO_DE_DEPOSITO"; } }
        public override string ToString()
        {
            return this.Descripcion;
        }
        public override InstanceKey key => new InstanceKey(this.entityName, this.Descripcion);
    }
}
