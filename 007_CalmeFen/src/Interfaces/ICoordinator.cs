/*
 * Entity-name-keyed access to instances: lookup by id, by InstanceKey or by filter string,
 * creation, saving, and conversion to and from JSON, each taking the IContext of the current call.
 */
using System.Collections.Generic;

namespace CalmeFen.Interfaces {
    public interface ICoordinator {
        IInstance GetInstance(IContext context, string entityName, long id, bool recursive = false);
        IInstance GetInstance(IContext context, string entityName, InstanceKey key, bool recursive = false);
        IEnumerable<IInstance> GetInstances(IContext context, string entityName, string filter = "");

        IInstance FromJSON(IContext context, string json);
        string ToJSON(IContext context, IInstance f);
        IInstance CreateInstance(IContext context,string entityName);
        void SaveInstance(IContext context, IInstance instance, bool fullDatabaseVerification = false);
    }
}
