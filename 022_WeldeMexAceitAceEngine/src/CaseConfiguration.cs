/*
 * Wraps a native configuration record and defines the enumerations that describe how a case is
 * computed: scaling, allocation level, grouping, inflation, discounting, result type, risk method
 * and units. Several enums carry explicit numbers that do not follow declaration order, so values
 * passed to native code must come from the enum names, not from their position. IsLinked reports
 * whether the record is shared.
 */
using System;
using System.Runtime.CompilerServices;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class CaseConfiguration : CaseConfigurationBase, IDisposable {
    public enum ActivatedPEScale {
      SetToZero,
      EstimateMean,
      ReportPE
    }

    /// <summary>
    /// All allocation values are negative, with -255 and -256 set well apart from the three
    /// numbered levels.
    /// </summary>
    public enum AllocationOption {
      AtFirstWBSLevel = -1,
      AtSecondWBSLevel = -2,
      AtThirdWBSLevel = -3,
      AtLastWBSLevel = -255,
      AtMean = -256
    }

    public enum GroupingActivation {
      PassThrough,
      UseGroupSetting,
      AlwaysOn,
      AlwaysOff
    }

    /// <summary>
    /// BY takes 0, TY 1 and SY 2, so declaration order does not match numeric order here.
    /// </summary>
    public enum InflationType {
      BY,
      SY = 2,
      TY = 1,
      Default = 99
    }

    public enum PVDiscountMethodType {
      /// <summary>
      /// Numeric order is End 0, Middle 1, Start 2, with Count 3 after them.
      /// </summary>
      Middle = 1,
      End = 0,
      Start = 2,
      Count = 3
    }

    public enum ResultValueType {
      Obligation,
      Expenditure,
      PresentValue,
      ReportableBaseYear
    }

    public enum RiskMethod {
      LatinHypercube = 1
    }

    /// <summary>
    /// UseSessionSetting is 0 while Actual starts at 2, so Thousands, Millions and Billions take 3,
    /// 4 and 5.
    /// </summary>
    public enum Units {
      Actual = 2,
      Thousands,
      Millions,
      Billions,
      UseSessionSetting = 0
    }

    protected TConfiguration* m_Config;

    protected bool m_IsPersonal;

    public bool IsLinked {
      get {
        return !m_IsPersonal;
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
