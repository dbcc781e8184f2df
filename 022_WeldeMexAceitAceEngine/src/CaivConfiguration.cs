/*
 * Wraps a native options block and defines the enumerations for phasing, bias, estimate, limit and
 * target choices alongside a Years value. Years is read straight from the first four bytes of the
 * options block but written through Module1.SetCaivYears, so reads bypass the native setter. Reset
 * restores the options through Module1.ResetCaivOptions, and IsLinked reports whether the block is
 * shared.
 */
using System;
using System.Runtime.CompilerServices;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class CaivConfiguration : CaivConfigurationBase, IDisposable {
    public enum FYPhasing {
      Constant,
      AllYears,
      FYRange
    }

    public enum TypeOfBias {
      FindClosest,
      FindUnder,
      FindOver
    }

    public enum TypeOfEstimate {
      AsRow,
      AsCategory
    }

    public enum TypeOfLimit {
      None,
      Minimum,
      Maximum,
      Both
    }

    public enum TypeOfTarget {
      Supplied,
      RowThroughput
    }

    protected bool m_IsPersonal;

    protected TIceCaivOptions* m_Options;

    public void Reset() {
      Module1.ResetCaivOptions(m_Options);
    }

    public bool IsLinked {
      get {
        return !m_IsPersonal;
      }
    }

    public int Years {
      get {
        return *(int*)m_Options;
      }

      set {
        Module1.SetCaivYears(m_Options, value);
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
