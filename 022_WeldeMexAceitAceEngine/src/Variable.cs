/*
 * Wraps a native equation token and lets a caller detach it from shared data. Setting IsLinked to
 * false while linked allocates a 0x70-byte block, fills it from the current token with
 * EQ_TOKEN.Copy and marks the wrapper personal. If Copy throws, the new block is freed and
 * m_Variable and the flag are left unchanged. Setting true, or false again, does nothing.
 */
using System;
using System.Runtime.CompilerServices;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class Variable : VariableBase, IDisposable {
    public enum Classification {
      ValueID,
      RowID,
      ColumnID,
      DottedID,
      AddressID,
      DottedAddressID
    }

    private EQ_TOKEN* m_Variable;

    private bool m_IsPersonal;

    public bool IsLinked {
      get {
        return !m_IsPersonal;
      }

      set {
        if (!m_IsPersonal && !value) {
          EQ_TOKEN* newVar = (EQ_TOKEN*)Native.@new((uint)(0x70UL));
          bool constructed = false;

          try {
            m_Variable = newVar != null ? EQ_TOKEN.Copy(newVar, m_Variable) : null;
            constructed = true;
          }
          finally {
            if (!constructed) {
              Native.delete(newVar);
            }
          }

          m_IsPersonal = true;
        }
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
