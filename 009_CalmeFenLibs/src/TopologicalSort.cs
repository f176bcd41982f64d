/*
 * Orders items so that each one comes after its dependencies, using a depth-first walk that adds
 * an item only once all its dependencies have been added. Sort starts a walk from every source
 * item and shares one visited map across them, so each item appears once. Dependencies reached
 * outside the source are included as well.
 */
using System;
using System.Collections.Generic;
using CalmeFen.Interfaces;

namespace CalmeFen.Libs
{
    public static class TopologicalSort
    {
        public static IList<T> Sort<T>(IEnumerable<T> source,  Func<T, IEnumerable<T>> getDependencies, string tag) where T: IName
        {
            List<T> sorted = new List<T>();
            // True marks an item still on the current walk path, and false marks one already
            // finished.
            Dictionary<T, bool> visited = new Dictionary<T, bool>();

            foreach (var item in source)
            {
                Visit(item, getDependencies, sorted, visited, default(T), tag);
            }

            return sorted;
        }

        public static void Visit<T>(T item, Func<T, IEnumerable<T>> getDependencies, List<T> sorted, Dictionary<T, bool> visited, T parent, string tag) where T : IName
        {
            bool inProcess;
            var alreadyVisited = visited.TryGetValue(item, out inProcess);

            if (alreadyVisited)
            {
                // Reaching an item still in process means a cycle, and the message names the edge
                // that closed it, such as "A->A" for a self-dependency.
                if (inProcess)
                {
                    string parentName = "";
                    if (parent != null)
                        parentName = parent.name;

                    throw new ArgumentException("Cyclic dependency found at " + tag + ": "+ parentName + "->" + item.name);
                }
            }
            else
            {
                visited[item] = true;

                var dependencies = getDependencies(item);
                if (dependencies != null)
                {
                    foreach (var dependency in dependencies)
                    {
                        Visit(dependency, getDependencies, sorted, visited, item, tag);
                    }
                }

                // Adding the item after its dependencies gives post-order: if A depends on B, the
                // list is [B, A].
                visited[item] = false;
                sorted.Add(item);
            }
        }
    }
}
