/*
 * Carries the settings of one resource within a worksheet set, compares two of them by their
 * settings, and flattens one into a row of text fields.
 */
using System.Collections.Generic;

namespace TPDomain
{
    public class TPWorksheetSetResource
    {
        public string WorksheetSetName { get; set; }
        public string ResourceName { get; set; }
        public string ActivityName { get; set; }
        public string CostObjectName { get; set; }
        public double UnitCost { get; set; }
        public double Overtime { get; set; }
        public double Overhead { get; set; }
        public double GandA { get; set; }
        public double FeeProfit { get; set; }
        public double CostOfMoney { get; set; }
        public double TimeWorked { get; set; }
        public double Availability { get; set; }
        public string Distribution { get; set; }
        public string EscalationSet { get; set; }
        public double Multiplier { get; set; }

        /// <summary>
        /// Compares only the settings: UnitCost, Overtime, Overhead, GandA, FeeProfit, CostOfMoney,
        /// TimeWorked, Availability, Multiplier, Distribution and EscalationSet. The four names are
        /// ignored, so identical settings under other names count as equal. Numbers must match
        /// exactly; strings compare by value, and null equals only null. Every check runs even
        /// after one fails, and inRes must not be null.
        /// </summary>
        public bool IsEqual(TPWorksheetSetResource inRes)
        {
            bool ret = true;
            if(UnitCost != inRes.UnitCost) 
            {
                ret = false;
            }
            if(Overtime != inRes.Overtime)
            {
                ret = false;
            }
            if(Overhead != inRes.Overhead)
            {
                ret = false;
            }
            if(GandA != inRes.GandA)
            {
                ret = false;
            }
            if(FeeProfit != inRes.FeeProfit)
            {
                ret = false;
            }
            if(CostOfMoney != inRes.CostOfMoney)
            {
                ret = false;
            }
            if(TimeWorked != inRes.TimeWorked)
            {
                ret = false;
            }
            if (Availability != inRes.Availability)
            {
                ret = false;
            }
            if (Distribution != inRes.Distribution)
            {
                ret = false;
            }
            if (EscalationSet != inRes.EscalationSet)
            {
                ret = false;
            }
            if (Multiplier != inRes.Multiplier)
            {
                ret = false;
            }
            return ret;
        }

        /// <summary>
        /// Returns 15 strings in this order: set, cost object, activity and resource names, then
        /// the eleven settings, with numbers in the current culture's format. A null Distribution
        /// throws NullReferenceException, while null names or a null EscalationSet are passed
        /// through as null.
        /// </summary>
        public List<string> GetAllValues()
        {
            return new List<string>() { this.WorksheetSetName, this.CostObjectName,
                                        this.ActivityName, this.ResourceName, this.UnitCost.ToString(), 
                                        this.Overtime.ToString(), this.Overhead.ToString(), this.GandA.ToString(), 
                                        this.FeeProfit.ToString(), this.CostOfMoney.ToString(), 
                                        this.TimeWorked.ToString(), this.Availability.ToString(), 
                                        this.Distribution.ToString(), this.EscalationSet, this.Multiplier.ToString()};
        }
    }
}
