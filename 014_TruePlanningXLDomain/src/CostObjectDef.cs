/*
 * Describes one cost object type with lists of input, metric and activity definitions. AddInput
 * and AddMetric add an entry built from the given definition only when no entry of that name
 * exists, which keeps names unique as long as the lists are filled through them. The name queries
 * return sorted lists of names, and each Has check is true only for exactly one match. The two
 * sort methods replace the lists with new sorted lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TruePlanningXLDomain
{
    public class CostObjectDef
    {
        public CostObjectDef()
        {
            myInputs = new List<InputDef>();
            myMetrics = new List<MetricDef>();
            myActs = new List<TPActivity>();
        }
		
        // The id can be non-unique if the parents is different. Ex: Hardware Components
        public string Id { get; set; }
        public string Name { get; set; }
        public string FamilyName { get; set; }
        public string ShortName { get; set; }
        public int Parent { get; set; }

        public string baseCO {get; set;}

        public List<InputDef> myInputs {get; set;}
        public List<MetricDef> myMetrics { get; set; }
        public List<TPActivity> myActs { get; set; }

        /// <summary>
        /// A second input with an existing name is ignored, not merged, and the list receives a new
        /// InputDef built from inI rather than inI itself.
        /// </summary>
        public void AddInput(InputDef inI)
        {
            if (myInputs.Where(z => z.Name == inI.Name).Count() == 0)
            {
                InputDef tmp = new InputDef(inI);
                myInputs.Add(tmp);
            }
        }

        public void AddMetric(MetricDef inM)
        {
            if (myMetrics.Where(z => z.Name == inM.Name).Count() == 0)
            {
                MetricDef tmp = new MetricDef(inM);
                myMetrics.Add(tmp);
            }
        }

        public List<string> GetInputNames()
        {
            return myInputs.OrderBy(i=>i.Name).Select(i=>i.Name).ToList();
        }

        /// <summary>
        /// Keeps only visible non-separator inputs and marks temporal ones, so a temporal input X
        /// becomes "X - Temporal"; sorting comes after the suffix is added, so the suffix takes
        /// part in the ordering.
        /// </summary>
        public List<string> GetInputNamesDecorated()
        {
            List<string> decoNames = new List<string>();
            foreach (var curInput in myInputs)
            {
                if (curInput.IsVisible == 1 && curInput.IsSeperator == 0)
                {
                    string tpNameDecorated = curInput.Name;
                    if (curInput.IsTemporal == 1)
                    {
                        tpNameDecorated += " - Temporal";
                    }
                    decoNames.Add(tpNameDecorated);
                }
            }
            decoNames.Sort();
            return decoNames;
        }


        public List<string> GetTemporalInputNames()
        {
            return myInputs.Where(i=>i.IsTemporal == 1).OrderBy(i => i.Name).Select(i => i.Name).ToList();
        }


        /// <summary>
        /// Unlike GetInputNames, which returns every input, this skips hidden and separator
        /// metrics.
        /// </summary>
        public List<string> GetMetricNames()
        {
            return myMetrics.Where(i=>i.IsVisible == 1 && i.IsSeparator == 0).OrderBy(i => i.Name).Select(i => i.Name).ToList();
        }


        public bool HasInputByName(string inputName)
        {
            // Both no match and a duplicate added straight to the list give false.
            if (myInputs.Where(z=>z.Name == inputName).Count()!= 1)
            {
                return false;
            }
            return true;
        }

        public bool HasMetricByName(string metricName)
        {
            if (myMetrics.Where(z => z.Name == metricName).Count() != 1)
            {
                return false;
            }
            return true;
        }

        public bool HasMetricByInternalName(string metricInternalName)
        {
            if (myMetrics.Where(z => z.InternalName == metricInternalName).Count() != 1)
            {
                return false;
            }
            return true;
        }

        public void SortInputsMetricsByName()
        {
            // OrderBy is stable, so equal names keep their earlier relative order; new lists
            // replace the old ones, so a reference taken earlier no longer follows myInputs.
            myInputs = myInputs.OrderBy(z => z.Name).ToList();
            myMetrics = myMetrics.OrderBy(z => z.Name).ToList();
        }

        public void SortInputsMetricsByDisplayOrder()
        {
            myInputs = myInputs.OrderBy(z => z.DisplayOrder).ToList();
            myMetrics = myMetrics.OrderBy(z => z.DisplayOrder).ToList();
        }
    }
}
