/*
 * Adds up eight cost totals for a mapping as doubles: direct, fringe, overhead, overtime, material
 * burden, G&A, COM and fee or profit. The constructor calls Clear, so a new instance and a cleared
 * one both start with every total at zero.
 */
namespace TrueBOE.Model
{
    public class MappedCosts
    {
        public double MappedDirectCost { get; set; }
        public double MappedFringeCost { get; set; }
        public double MappedOverheadCost { get; set; }
        public double MappedOvertimeCost { get; set; }
        public double MappedMaterialBurdenCost { get; set; }
        public double MappedGA { get; set; }
        public double MappedCOM { get; set; }
        public double MappedFeeOrProfit { get; set; }

        public MappedCosts()
        {
            this.Clear();
        }

        /// <summary>
        /// Resets all eight totals so one instance can be reused for another round. A cost property
        /// added later must be reset here too, or it carries its old value over.
        /// </summary>
        public void Clear()
        {
            this.MappedFringeCost = 0.0;
            this.MappedDirectCost = 0.0;
            this.MappedOvertimeCost = 0.0;
            this.MappedOverheadCost = 0.0;
            this.MappedMaterialBurdenCost = 0.0;
            this.MappedGA = 0.0;
            this.MappedCOM = 0.0;
            this.MappedFeeOrProfit = 0.0;
        }
       
    }
}
