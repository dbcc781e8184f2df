/*
 * Holds correlation groups and settings for sampling a risk distribution and turns a sample into
 * binned probability increments. RiskGroup wraps a native TRiskGroup; DistributionGenerator keeps
 * groups by name in m_Groups, the random numbers it has handed out in m_UsedSeeds, and the Count
 * and Iterations settings. GeneratePDF calls Generate with the spec and point estimate, sorts the
 * result, and walks equal-width bins from the smallest to the largest value, asking GetPercentile
 * for the cumulative share at each bin start.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using WeldeMex.Aceit.Util;

namespace WeldeMex.Aceit.AceEngine
{
    public class RiskGroupBase
    {
        protected unsafe EntryEdge* m_InternalRef;
    }

    /// <summary>
    /// RiskGroup
    /// </summary>
    public partial class RiskGroup
        : RiskGroupBase, IDisposable
    {
        unsafe private TRiskGroup* m_Group;

        #region IDisposible
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool isDisposing)
        {
            if (isDisposing)
            {
                Cleanup();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion

    }

    /// <summary>
    /// DistributionGenerator
    /// </summary>
    public partial class DistributionGenerator : IDisposable
    {
        int m_Count = 0;
        /// <summary>
        /// Default sample count of 200 until Iterations is set.
        /// </summary>
        int m_Iterations = 200;
        Dictionary<string, RiskGroup> m_Groups;
        /// <summary>
        /// Every number NextRNum returns is recorded here, so the same generator never returns one
        /// twice.
        /// </summary>
        SortedSet<int> m_UsedSeeds;

        /// <summary>
        /// default constructor
        /// </summary>
        public DistributionGenerator()
        {
            m_Groups = new Dictionary<string, RiskGroup>();
            m_UsedSeeds = new SortedSet<int>();
        }

        /// <summary>
        /// number of cdf points to generate in the cdf
        /// </summary>
        public int Count
        {
            get { return m_Count; }
            set { m_Count = value; }
        }

        /// <summary>
        /// number of iterations to perform to generate the sample
        /// </summary>
        public int Iterations
        {
            get { return m_Iterations; }
            set { m_Iterations = value; }
        }

        /// <summary>
        /// adds a correlation group with the specified name
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public RiskGroup AddGroup(string name)
        {
            // A name already present returns the existing group instead of replacing it, so
            // repeated calls with one name share one RiskGroup.
            if (!m_Groups.ContainsKey(name))
            {
                m_Groups.Add(name, new RiskGroup(name));
            }

            return m_Groups[name];
        }

        /// <summary>
        /// generates a cumulative distribution using the given spec
        /// </summary>
        /// <param name="spec"></param>
        /// <param name="PtEst"></param>
        /// <param name="BinCount"></param>
        /// <returns></returns>
        //! Reports probability, value pairs for a cumulative distribution generated using the given spec
        public List<RiskCDFEntry> GeneratePDF(string spec, double PtEst, int BinCount)
        {
            List<RiskCDFEntry> pdf = new List<RiskCDFEntry>();
            List<double> temp = new List<double>();
            temp = Generate(spec, PtEst);
            // Sorting ascending puts the minimum at index 0 and the maximum at the last index,
            // which the bin width below reads.
            temp.Sort();
            double[] base_sorted_arr = new double[temp.Count];
            base_sorted_arr.SetValue((0.5) / m_Iterations, 0);
            for (int i = 1; i < temp.Count - 2; i++)
            {
                base_sorted_arr.SetValue((double)i / (double)m_Iterations, i);
            }
            int lxIterations = m_Iterations;
            base_sorted_arr.SetValue((lxIterations - 0.5) / lxIterations, temp.Count - 1);

            double[] currvalue = new double[BinCount];
            double[] incr = new double[BinCount];
            double lxMin = (double)temp.ToArray().GetValue(0);
            // The sample span is split over BinCount - 1 steps; for samples from 10 to 50 with
            // BinCount 5, the width is 10 and the bin starts are 10, 20, 30 and 40.
            double lxRange = ((double)temp.ToArray().GetValue(temp.Count - 1) - lxMin) / (BinCount - 1);
            double prev, lxCmp;
            // Reverse reorders temp in place, so lxBaseBackward holds the samples largest first
            // when handed to GetPercentile.
            temp.Reverse();
            double[] lxBaseBackward = temp.ToArray();
            prev = 0;
            // Each pass records the bin start, asks for its cumulative share and keeps only the
            // rise since the previous bin; prev starts at 0, so the first increment is the share
            // at the minimum itself.
            for (int i = 0; i < BinCount - 1; i++)
            {
                currvalue.SetValue(lxMin, i);
                lxCmp = WeldeMex.Aceit.Util.Math.GetPercentile(lxBaseBackward, temp.Count, lxMin);
                incr.SetValue(lxCmp - prev, i);
                prev = lxCmp;
                lxMin += lxRange;
            }
            
            // Only BinCount - 1 entries are emitted, each pairing a bin's increment with that
            // bin's start value.
            for (int i = 0; i < BinCount - 1; i++)
            {
                //Add to the collection
                RiskCDFEntry lxEntry = new RiskCDFEntry((double)incr.GetValue(i), (double)currvalue.GetValue(i));
                pdf.Add(lxEntry);
            }
            
            return (pdf);
        }
        
        unsafe private int NextRNum()
        {
        	int lxRnum;

            // Draws scaled random integers until one turns up that has not been handed out yet,
            // then records it.
            do
            {
                lxRnum = (int)(WeldeMex.Aceit.Util.Math.Random() * WeldeMex.Aceit.Util.Math.MaxRandNum);
            } while (m_UsedSeeds.Contains(lxRnum));

            m_UsedSeeds.Add(lxRnum);
            return lxRnum;
        }

        #region IDisposible

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool isDisposing)
        {
            if (isDisposing)
            {
                // Releases the seed set and group dictionary by dropping the references.
                m_UsedSeeds = null;
                m_Groups = null;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
