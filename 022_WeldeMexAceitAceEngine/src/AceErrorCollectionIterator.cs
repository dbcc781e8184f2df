/*
 * Holds the state for enumerating an error collection: a pointer to the native list, a cursor to
 * the current item, a creation stamp and a first-call flag. Current delegates to GetCurrent and
 * Dispose(true) to Destroy.
 */
using System;
using System.Collections;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class AceErrorCollection {
    unsafe public partial class Iterator : IEnumerator, IDisposable {
      private long m_CreateTime;

      private AxisKey* m_Errors;

      private std.NativeErrorItem* m_CurError;

      private bool IsFirstTime;

      public virtual object Current {
        get { return GetCurrent(); }
        set {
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
}
