/*
 * Gives the ISecurity, and the IRepository for an entity name, per call context.
 */
namespace CalmeFen.Interfaces {
    public interface IDispatcher {
        ISecurity GetSecurity(IContext context);
        IRepository GetRepository(IContext context,string entityName);
    }
}
