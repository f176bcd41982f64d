/*
 * Defines a composite instance key as a list of string parts, compared and hashed by its
 * comma-joined text, and two nested dictionaries that index entries first by a string and then by
 * such a key.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;

namespace CalmeFen.Interfaces
{
    public class InstanceKey:List<object> 
    {
        public InstanceKey()
        {

        }
        public InstanceKey(String uniquekey) : this(new object[] { uniquekey })
        {
        }

        /// <summary>
        /// Every part must be a string; a null part also fails because null is not a string, and
        /// the throw happens before anything is added.
        /// </summary>
        public InstanceKey(params object[] key)
        {
            foreach(var k in key)
            {
                if(!(k is string))
                {
                    throw new Exception("invalid key type");
                }
            }
            this.AddRange(key);
        }
        /// <summary>
        /// Takes each JSON token's underlying value, so numbers or booleans in the array fail the
        /// string check above.
        /// </summary>
        public InstanceKey(JArray jarray) : this(jarray.Values().Cast<JValue>().Select(v => v.Value).ToArray())
        {
        }

        public override string ToString()
        {
            
            return string.Join(",", this);
        }
        public override bool Equals(object obj)
        {
            return obj != null && this.ToString().Equals(obj.ToString());
        }
        public override int GetHashCode()
        {
            return ToString().GetHashCode();
        }
    }

    public class RepoInstanceBag:Dictionary<String, Dictionary<InstanceKey, PairRepoInstance>>
    {
        public RepoInstanceBag()
        {
        }
    }
    public class InstancesBag : Dictionary<String, Dictionary<InstanceKey, IInstance>>
    {
        public InstancesBag()
        {
        }
    }
}
