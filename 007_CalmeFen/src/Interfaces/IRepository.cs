/*
 * Storage contracts for instances. IRepository reads by id, key or filter, and counts, saves,
 * deletes, compares and deserializes instances. IRepositoryMasive adds bulk inserts and updates.
 * IWithKeepRepository extends IRepository with deserialization taking a local and a remote id.
 */
using System.Collections.Generic;

namespace CalmeFen.Interfaces {
    public interface IRepository {
        /// <summary>
        /// Unlike ICoordinator, these methods take no entity name; IDispatcher.GetRepository
        /// chooses the repository by entity name.
        /// </summary>
        IInstance GetInstance(IContext context, long id, bool recursive = false);
        IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false);
        IEnumerable<IInstance> GetInstances(IContext context, string filter,bool recursive = false);
        IInstance GetEmptyInstance();
        void LoadFKs(IInstance instance,RepoInstanceBag repoInstances, IContext context);
        void SaveInstance(IInstance instance, IContext context, bool forceInsert = false);
        void DeleteInstance(IContext context, IInstance instance);
        void CompareAndUpdate(IInstance iSource,IInstance iDest, IContext context);
        IEnumerable<IInstance> DeserializeInstances(string res);
        long GetInstancesCount(IContext context, string filter);
        void DeleteAll(IContext context);
        long GetMaxLocalId(IContext context);
    }

    public interface IRepositoryMasive {
        void MasiveInserts(IEnumerable<IInstance> ms, IContext context);
        void MasiveUpdates(IEnumerable<IInstance> ms, IContext context);
    }

    public interface IWithKeepRepository:IRepository {
		IInstance DeserializeInstance(string res,long idLocal,int idRemoto);
	}
}
