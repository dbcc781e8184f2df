/*
 * Wraps a native cumulative-distribution risk specification, letting callers mark it discrete or
 * continuous, size its CDF table and write its points by index. The CDF setter resizes the native
 * table to the list's count and then writes each point in order, so a three-entry list gives
 * SetCDFSize(3) followed by points 0, 1 and 2. Single points go through SetCDFEntry, which the
 * indexer setter also uses, and Reset hands the spec back to native code.
 */
using System;
using System.Collections.Generic;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class RiskSpecification : RiskSpecificationBase, IDisposable {
    private TRiskCDFSpec* m_Spec;

    private bool m_IsPersonal;

    public bool IsLinked {
      get {
        return !m_IsPersonal;
      }
    }

    public bool IsDiscrete {
      get {
        return Module1.HasNonDefaultRiskParameter((TRiskSpecification*)m_Spec);
      }

      // Both branches set the same read-only parameter kind with a zero argument and differ only
      // in the discrete or continuous range preset.
      set {
        if (value) {
          Module1.SetRiskParameter((TRiskSpecification*)m_Spec, TRiskParameter.TKindOf.ReadOnly, TRiskParameter.TPreset.DiscreteRange, 0L);
        }
        else {
          Module1.SetRiskParameter((TRiskSpecification*)m_Spec, TRiskParameter.TKindOf.ReadOnly, TRiskParameter.TPreset.ContinuousRange, 0L);
        }
      }
    }

    public int CDFSize {
      set {
        Module1.SetCDFSize(m_Spec, value);
      }
    }

    public RiskCDFEntry this[int Index] {
      get {
        return GetCDFEntry(Index);
      }

      set {
        SetCDFEntry(Index, value);
      }
    }

    public List<RiskCDFEntry> CDF {
      set {
        // A null list throws on value.Count here, before the native size changes; resizing comes
        // first so each index below is within the new table.
        Module1.SetCDFSize(m_Spec, value.Count);

        for (int i = 0; i < value.Count; ++i) {
          RiskCDFEntry entry = value[i];

          Module1.SetCDFPoint(m_Spec, i, entry.Confidence, entry.Value);
        }
      }
    }

    public void Reset() {
      Module1.ResetRiskSpecification(m_Spec);
    }

    public void SetCDFEntry(int Index, RiskCDFEntry NewEntry) {
      // A null NewEntry throws while reading Confidence, before the native call is made.
      Module1.SetCDFPoint(m_Spec, Index, NewEntry.Confidence, NewEntry.Value);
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
