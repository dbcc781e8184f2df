/*
 * Wraps a native configuration manager as a non-synchronized ICollection whose SyncRoot is the
 * wrapper itself. A nested Iterator holds its own native collection pointer, a cursor to the
 * current configuration, a creation stamp and a first-call flag. IsLinked reports whether the
 * manager is shared rather than owned, and both the collection and the iterator route
 * Dispose(true) into Destroy.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class CaseConfigurationCollection : CaseConfigurationCollectionBase, ICollection, IDisposable {
    unsafe public partial class Iterator : IEnumerator, IDisposable {
      private long m_CreateTime;

      private BoxOffset* m_Configs;

      private NativeConfigIterator.iterator* m_CurConfig;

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

    private TConfigManager* m_Configs;

    private bool m_IsPersonal;

    /// <summary>
    /// Always false; callers that need thread safety must lock SyncRoot, which returns this
    /// instance.
    /// </summary>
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

    public void Remove(int ConfigID) {
      Module1.HasConfiguration(m_Configs, ConfigID);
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
