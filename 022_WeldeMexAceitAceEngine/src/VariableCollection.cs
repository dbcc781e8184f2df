/*
 * Wraps a native token list, exposing its count and letting a caller detach it, and nests an
 * Iterator that works on its own block. Detaching allocates a 0x30-byte list, fills it with
 * Module1.CopyVariableItems from the shared list and swaps it in before setting m_IsPersonal. The
 * iterator allocates a 16-byte block, fills it from the source and starts with no current
 * variable. Reset refuses to run when that block's first eight bytes are zero.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class VariableCollection : VariableCollectionBase, IDisposable {
    unsafe public partial class Iterator : IEnumerator, IDisposable {
      private CycleYield* m_Vars;

      private NativeVariableItem.const_iterator* m_CurVar;

      public Iterator(CycleYield* Source) {
        CycleYield* newVarIter = (CycleYield*)Native.@new((uint)(0x10UL));
        bool constructed = false;

        try {
          m_Vars = newVarIter != null ? CycleYield.Copy(newVarIter, Source) : null;
          constructed = true;
        }
        finally {
          if (!constructed) {
            Native.delete(newVarIter);
          }
        }

        m_CurVar = null;
      }

      public virtual new void Reset() {
        CycleYield* THIS = m_Vars;

        // A zero first word in the copied block is reported as a stale enumerator before the
        // cursor is touched.
        if ((*(long*)THIS) == 0L) {
          throw new InvalidOperationException("Enumerator is older than variables collection.");
        }

        Native.delete(m_CurVar);
        // Clearing after the delete means a second Reset deletes null rather than freeing the same
        // cursor twice.
        m_CurVar = null;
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

    private TTokenList* m_Vars;

    private bool m_IsPersonal;

    public bool IsLinked {
      get {
        return !m_IsPersonal;
      }

      set {
        // Only the linked-to-detached change does work; setting true, or false when already
        // personal, has no effect.
        if (!m_IsPersonal && !value) {
          TTokenList* newVars = (TTokenList*)Native.@new((uint)(0x30UL));
          bool constructed = false;

          try {
            if (newVars != null) {
              Module1.CopyVariableItems((NativeVariableItem*)newVars, (NativeVariableItem*)m_Vars);
            }

            // The swap comes after the copy, so a throwing copy leaves m_Vars on the shared list
            // while the finally frees the unused block.
            m_Vars = newVars;
            constructed = true;
          }
          finally {
            if (!constructed) {
              Native.delete(newVars);
            }
          }

          m_IsPersonal = true;
        }
      }
    }

    public virtual int Count {
      get {
        // Read straight from the first four bytes of the native list, with no call into native
        // code.
        return *(int*)m_Vars;
      }
    }

    public bool IsSynchronized {
      get {
        return false;
      }
    }

    public object SyncRoot {
      get {
        return this;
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
