/*
 * Wraps a native case manager as a non-synchronized ICollection whose SyncRoot is the wrapper
 * itself. A nested Iterator holds its own collection pointer, a cursor to the current case ID, an
 * ordered case list, a creation stamp and a first-call flag. Remove hands a case ID to
 * Module1.RemoveCase on the manager pointer, and IsLinked reports whether that manager is shared
 * rather than owned.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class CaseInputsCollection : CaseInputsCollectionBase, ICollection, IDisposable {
    unsafe public partial class Iterator : IEnumerator, IDisposable {
      private long m_CreateTime;

      private BlobToken* m_Cases;

      private std.NativeCaseId* m_CurCaseID;

      private TCaseManager.TOrderedCaseList* m_CaseList;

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

    private TCaseManager* m_Cases;

    private bool m_IsPersonal;

    public virtual bool IsSynchronized {
      [return: MarshalAs(UnmanagedType.U1)]
      get {
        return false;
      }
    }

    public virtual object SyncRoot {
      get {
        return this;
      }
    }

    public bool IsLinked {
      get {
        return !m_IsPersonal;
      }
    }

    /// <summary>
    /// Acts directly on m_Cases, so while linked the removal is visible to every wrapper that
    /// shares the same manager.
    /// </summary>
    public void Remove(int CaseID) {
      Module1.RemoveCase(m_Cases, CaseID);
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
