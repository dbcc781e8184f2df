/*
 * Declares the base classes of the wrapper hierarchy; each holds a single protected pointer to a
 * native object of its own type and nothing else. Derived wrappers reach that pointer through the
 * inherited field. None of these bases allocate, free or check it, so its lifetime is left to the
 * derived types. CaseConfigurationBase names its field NativeConfigRef, while the others use
 * m_InternalRef.
 */
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class NativeObject {
    /// <summary>
    /// Inherited by AceError; no base class here initializes or frees it.
    /// </summary>
    protected PointPair* m_InternalRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class AceErrorCollectionBase {
    protected AxisKey* m_InternalRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class CaseConfigurationBase {
    /// <summary>
    /// Named differently from the other bases, so code moving between wrappers must use this name
    /// for configurations.
    /// </summary>
    protected BlockDescriptor* NativeConfigRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class CaseInputsBase {
    protected BoundsEntry* m_InternalRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class CaivConfigurationBase {
    protected BindingGroup* m_InternalRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class CaseConfigurationCollectionBase {
    protected BoxOffset* m_InternalRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class CaseInputsCollectionBase {
    protected BlobToken* m_InternalRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class RiskSpecificationBase {
    protected CursorUnit* m_InternalRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class RiskStatisticsBase {
    protected CaptionValue* m_InternalRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class ReferenceCollectionBase {
    protected RowRef* m_InternalRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class VariableBase {
    protected CellRef* m_InternalRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class VariableCollectionBase {
    protected CycleYield* m_InternalRef;
  }
}

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class ProcessingBase {
    protected DataCarrier* m_InternalRef;
  }
}
