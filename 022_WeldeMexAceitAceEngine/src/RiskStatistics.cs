/*
 * Reads results for one risk row from native storage: single, output and rank-sorted draws, rank
 * order, cost at a confidence, confidence at a cost, standard deviation and whether the
 * distribution is a single point. The draw queries also pass the stored phase index, which
 * PhaseIndex exposes. GetRankOrder, GetCost, GetConfidence and StdDeviation use only the row
 * pointer.
 */
using System;
using System.Runtime.CompilerServices;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class RiskStatistics : RiskStatisticsBase, IDisposable {
    private TRiskRow* m_Stats;

    private int m_Index;

    private bool m_IsPersonal;

    public double GetDraw(int Iteration) {
      return Module1.GetRiskDraw(m_Stats, Iteration, m_Index);
    }

    public double GetOutputDraw(int Iteration) {
      return Module1.GetRiskOutputDraw(m_Stats, Iteration, m_Index);
    }

    public double GetSortedDraw(int RankFromZero) {
      return Module1.GetRiskSortedDraw(m_Stats, RankFromZero, m_Index);
    }

    public int GetRankOrder(int Iteration) {
      return Module1.GetRiskRankOrder(m_Stats, Iteration);
    }

    public double GetCost(double ConfidenceAsFactor) {
      // Confidence arrives as a fraction and is scaled to a percentage, so 0.8 is sent as 80.0.
      return Module1.GetRiskCost(m_Stats, ConfidenceAsFactor * 100.0, TRiskRow.TReturnType.ReturnCost);
    }

    public double GetConfidence(double Cost) {
      // The cost is passed as given with a fixed tolerance of 1e-006, and a confidence is
      // requested back.
      return Module1.GetRiskConfidence(m_Stats, Cost, TRiskRow.TReturnType.ReturnConfidence, 1e-006);
    }

    public double StdDeviation {
      get {
        return Module1.GetRiskStdDeviation(m_Stats, TRiskRow.TReturnType.ReturnCost);
      }
    }

    public bool IsPointDistribution {
      get {
        return Module1.IsRiskPointDistribution(m_Stats);
      }
    }

    public int PhaseIndex {
      get {
        return m_Index;
      }
    }

    protected virtual void Dispose(bool disposing) {
      if (disposing) {
        Destroy();
      }
    }

    public void Dispose() {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
  }
}
