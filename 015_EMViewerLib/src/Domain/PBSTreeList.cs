/*
 * Flat list of cost objects with lookups from activity or resource ids and definition names.
 * SetParentStatus marks each cost object that has a deeper row directly after it.
 * PBSTreeNode.BuildTree later reads those flags, along with each row's Order and Indent, to turn
 * this list into a tree. The name-based searches go from cost object to activities, taken in
 * GetAllActivitiesInOrder order, and then to each activity's myRes resources.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EMViewerLib.Domain
{
    public class PBSTreeList
    {
        public List<PBSTreeCO> coList { get; set; }

        public PBSTreeList()
        {
            coList = new List<PBSTreeCO>();
        }

        /// <summary>
        /// Returns the Id of the first cost object whose activities contain ActId, and throws when
        /// no cost object does.
        /// </summary>
        public Guid FindCOByActId(Guid ActId)
        {
            Guid foundCO = Guid.Empty;

            IEnumerable<PBSTreeCO> qry = coList.Where(x => x.DoesActivityExist(ActId));
            if(qry.Count() < 1) throw new Exception("Cost Object not found for ActivityId");

            PBSTreeCO co = qry.First();
            if (co != null)
            {
                foundCO = co.Id;
            }

            return foundCO;
        }

        public Guid FindCOByResId(Guid ResId)
        {
            Guid foundCO = Guid.Empty;

            IEnumerable<PBSTreeCO> qry = coList.Where(x => x.DoesResourceExist(ResId));
            if (qry.Count() < 1) throw new Exception("Cost Object not found for ResourceId");
            PBSTreeCO co = qry.First();
            if (co != null)
            {
                foundCO = co.Id;
            }

            return foundCO;
        }

        /// <summary>
        /// Throws when no cost object holds ResId. Otherwise it scans every activity of the first
        /// such cost object without breaking, so the last matching activity wins, and it returns
        /// Guid.Empty if none matches.
        /// </summary>
        public Guid FindActByResId(Guid COId, Guid ResId)
        {
            Guid foundAct = Guid.Empty;
            IEnumerable<PBSTreeCO> qry = coList.Where(x => x.DoesResourceExist(ResId));
            if (qry.Count() < 1) throw new Exception("Cost Object not found for ResourceId");

            PBSTreeCO co = qry.First();

            foreach(PBSTreeAct act in co.GetAllActivitiesInOrder())
            {
                if (act.DoesResourceExist(ResId))
                {
                    foundAct = act.Id;
                }
            }
            return foundAct;
        }

        public void ClearCOList()
        {
            coList.Clear();
        }

        public void AddCO(PBSTreeCO co)
        {
            coList.Add(co);
        }


        /// <summary>
        /// Marks a cost object as a parent when some row has Order one higher and Indent one
        /// higher. For example, Order 3 Indent 1 followed by Order 4 Indent 2 marks the first row.
        /// Flags are only ever set, never cleared. This must run before BuildTree, which reads
        /// isParent.
        /// </summary>
        public void SetParentStatus(IEMVLog log)
        {
            foreach(PBSTreeCO co in coList)
            {
                int numChild = coList.Where(q => q.Order == (co.Order + 1) && q.Indent == (co.Indent + 1)).Count();

                if (numChild > 0)
                {
                    log.AddMessage(string.Format("{0}, {1}, {2} is parent", co.Name, co.Order, co.Indent));
                    co.isParent = true;
                }
            }
        }

        /// <summary>
        /// Matches cost objects by DefinitionName but activities by their display Name, collecting
        /// every match across all matching cost objects.
        /// </summary>
        public List<Guid> GetActivitiesForCO(string coName, string actName)
        {
            List<Guid> foundActs = new List<Guid>();

            foreach(PBSTreeCO co in coList)
            {
                if (co.DefinitionName == coName)
                {
                    foreach (PBSTreeAct act in co.GetAllActivitiesInOrder())
                    {
                        if (act.Name == actName)
                        {
                            foundActs.Add(act.Id);
                        }
                    }
                }
            }

            return foundActs;
        }

        /// <summary>
        /// Logs every comparison. The break keeps only the first activity per matching cost object,
        /// so the list holds at most one id per cost object.
        /// </summary>
        public List<Guid> GetActivitiesForCOByActDefName(string coName, string actDefName, IEMVLog log)
        {
            List<Guid> foundActs = new List<Guid>();

            foreach (PBSTreeCO co in coList)
            {
                log.AddMessage(string.Format("Comparing: {0} and {1} - InternalName: {2}", co.DefinitionName, coName, co.InternalName));
                if (co.DefinitionName == coName)
                {
                    foreach (PBSTreeAct act in co.GetAllActivitiesInOrder())
                    {
                        log.AddMessage(string.Format("Comparing: {0} and {1} - InternalName: {2}", act.DefinitionName, actDefName, act.InternalName));
                        if (act.DefinitionName == actDefName)
                        {
                            foundActs.Add(act.Id);
                            break;
                        }
                    }
                }
            }

            return foundActs;
        }


        /// <summary>
        /// All three names must match exactly, and every matching resource under every matching
        /// activity is collected.
        /// </summary>
        public List<Guid> GetResourcesForCOByActAndResDefName(string coName, string actDefName, string resDefName)
        {
            List<Guid> foundRes = new List<Guid>();

            foreach (PBSTreeCO co in coList)
            {
                if (co.DefinitionName == coName)
                {
                    foreach (PBSTreeAct act in co.GetAllActivitiesInOrder())
                    {
                        if (act.DefinitionName == actDefName)
                        {
                            foreach (PBSTreeResource res in act.myRes)
                            {
                                if (res.DefinitionName == resDefName)
                                    foundRes.Add(res.Id);
                            }
                        }
                    }
                }
            }

            return foundRes;
        }

        /// <summary>
        /// Same search, but a null or empty actDefName or resDefName matches any activity or
        /// resource. For example, ("Pump", "", "") returns every resource of every activity under
        /// cost objects whose DefinitionName is "Pump".
        /// </summary>
        public List<Guid> GetResourceForCOByActAndResDefNameSupportWildcard(string coName, string actDefName, string resDefName)
        {
            List<Guid> foundRes = new List<Guid>();

            // No wildcard for the cost object: an empty name returns an empty list.
            if (string.IsNullOrEmpty(coName)) return foundRes;

            foreach (PBSTreeCO co in coList)
            {
                if (co.DefinitionName == coName)
                {
                    foreach (PBSTreeAct act in co.GetAllActivitiesInOrder())
                    {
                        if (act.DefinitionName == actDefName || string.IsNullOrEmpty(actDefName))
                        {
                            foreach (PBSTreeResource res in act.myRes)
                            {
                                if (res.DefinitionName == resDefName || string.IsNullOrEmpty(resDefName))
                                    foundRes.Add(res.Id);
                            }
                        }
                    }
                }
            }

            return foundRes;
        }
    }
}
