/*
 * Extends the case configuration wrapper with write-only settings held in a separate native
 * model-properties record: first and last year, default and baseline case IDs, and the inflation
 * search mode. Each setter forwards straight to a Module1 call on m_MPConfig. Dispose(true)
 * destroys this layer first and then runs the base disposal in a finally block, so the base record
 * is released even if Destroy throws.
 */
using System.Runtime.ExceptionServices;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class ModelProperties : CaseConfiguration {
    public enum AppropMode {
      SearchByCode = 1,
      SearchByTerm
    }

    protected TModelProperties* m_MPConfig;

    protected ClipTarget* m_InternalRef;

    public int FirstYear {
      set {
        Module1.SetFirstYear(m_MPConfig, value);
      }
    }

    public int LastYear {
      set {
        Module1.SetLastYear(m_MPConfig, value);
      }
    }

    public int NumYears {
      set {
      }
    }

    public int DefaultCaseID {
      set {
        Module1.SetDefaultCaseID(m_MPConfig, value);
      }
    }

    public int BaselineCaseID {
      set {
        Module1.SetBaselineCaseID(m_MPConfig, value);
      }
    }

    public AppropMode SearchMode {
      set {
        // Only SearchByTerm selects the term mode; any other value, including an undefined number
        // cast to AppropMode, falls back to SearchByCode.
        if (value == AppropMode.SearchByTerm) {
          Module1.SetSearchMode(m_MPConfig, TICEInflator.TSearchMode.SearchByTerm);
        }
        else {
          Module1.SetSearchMode(m_MPConfig, TICEInflator.TSearchMode.SearchByCode);
        }
      }
    }

    /// <summary>
    /// The attribute lets the try/finally here handle corrupted-state exceptions raised by native
    /// code, which the .NET Framework does not deliver to managed handlers by default.
    /// </summary>
    [HandleProcessCorruptedStateExceptions]
    protected override void Dispose(bool disposing) {
      if (disposing) {
        try {
          Destroy();
        }
        finally {
          base.Dispose(true);
        }
      }
      else {
        // The finalizer path skips Destroy in this class and leaves Dispose(false) handling to the
        // base class.
        base.Dispose(false);
      }
    }
  }
}
