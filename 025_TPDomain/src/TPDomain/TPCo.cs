/*
 * A tree node identified by Order and Name that holds TPAct entries, child TPCo nodes and string
 * attributes. HasData and GetData search depth-first. A node whose Name and Order both match
 * answers from its own activities; otherwise the search moves through kids in list order and stops
 * at the first hit. GetUniqueMonthsList walks the whole tree and passes one shared list to every
 * activity.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TPDomain
{
    public class TPCo
    {
        public string Order { get; set; }
        public string Name { get; set; }
        public List<TPAct> myAct { get; private set; }
        public List<TPCo> kids { get; private set; }
        public SortedList<string, string> attributes { get; private set; }

        public TPCo()
        {
            myAct = new List<TPAct>();
            kids = new List<TPCo>();
            attributes = new SortedList<string, string>();
        }

        public bool HasData(string inOrder, string coName, string actName, string resName, string resType)
        {
            bool retVal = false;

            // A matching node with no matching activity still falls through to search its kids.
            if (coName == Name && Order == inOrder)
            {
                retVal = myAct.Any(z => z.Name == actName && z.HasData(resName, resType));
                if (retVal)
                {
                    return retVal;
                }
            }
            foreach (TPCo kid in kids)
            {
                retVal = kid.HasData(inOrder, coName, actName, resName, resType);
                if (retVal)
                {
                    return retVal;
                }
            }
            return retVal;
        }

        public void GetUniqueMonthsList(ref List<string> months)
        {
            foreach (TPAct act in myAct)
            {
                act.GetUniqueMonths(ref months);
            }
            foreach (TPCo co in kids)
            {
                co.GetUniqueMonthsList(ref months);
            }
        }

        public SortedList<string, double> GetData(string inOrder, string coName, string actName, string resName, string resType)
        {
            SortedList<string, double> retVal = null;

            // Unlike HasData, a matching node returns at once and its kids are never searched.
            if (coName == Name && Order == inOrder)
            {
                var tpacts = myAct.Where(z => z.Name == actName && z.HasData(resName, resType));

                if (tpacts.Any())
                {
                    var tpres = tpacts.First().myRes.Where(z => z.Name == resName && z.Type == resType);
                    if (tpres.Any())
                    {
                        // If the activity matched but no resource has that Name and Type, retVal
                        // stays null, and the parent then goes on to the next kid.
                        retVal = tpres.First().Data;
                    }
                }
                else
                {
                    // An empty list is not null, so a matching node with no such activity ends the
                    // search with empty data.
                    retVal = new SortedList<string, double>();
                }
                return retVal;
            }


            foreach (TPCo kid in kids)
            {
                retVal = kid.GetData(inOrder, coName, actName, resName, resType);
                if (retVal != null)
                {
                    return retVal;
                }
            }


            return retVal;
        }

        public TPCo GetKidWithOrder(string order)
        {
            TPCo retVal = null;

            // Takes the first kid whose Order is equal, or null when there is none.
            var squeeze = kids.Where(z => z.Order == order);
            if (squeeze.Any())
            {
                retVal = squeeze.First();
            }
            return retVal;

        }

        public void SetAttributes(SortedList<string, string> inAttr)
        {
            // Stores the list it is given in place of the one created in the constructor.
            attributes = inAttr;
        }
    }
}
