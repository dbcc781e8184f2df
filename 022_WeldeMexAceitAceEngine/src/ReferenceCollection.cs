/*
 * Wraps a native token reference list, reporting sharing through IsLinked, with a SyncRoot that is
 * the wrapper itself, and nests an Iterator over it. The iterator allocates its own 16-byte block,
 * fills it from the source with RowRef.Copy and starts with no current reference. Reset throws if
 * the first eight bytes of that block are zero; otherwise it frees the current reference and
 * clears it, returning to the state the constructor leaves.
 */
using System;
using System.Collections;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class ReferenceCollection : ReferenceCollectionBase, IDisposable {
    unsafe public partial class Iterator : IEnumerator, IDisposable {
      private RowRef* m_Refs;

      private std.NativeReference* m_CurRef;

      public Iterator(RowRef* Source) {
        RowRef* newRefIter = (RowRef*)Native.@new((uint)(0x10UL));
        bool constructed = false;

        try {
          m_Refs = newRefIter != null ? RowRef.Copy(newRefIter, Source) : null;
          constructed = true;
        }
        finally {
          // If Copy throws, the 16-byte block is freed before the exception leaves, and the
          // constructor never reaches the cursor reset.
          if (!constructed) {
            Native.delete(newRefIter);
          }
        }

        m_CurRef = null;
      }

      /// <summary>
      /// new hides any inherited Reset, and virtual lets subclasses of the iterator override this
      /// one.
      /// </summary>
      public virtual new void Reset() {
        RowRef* THIS = m_Refs;

        // A zero first word in the copied block is reported as a stale enumerator before any
        // cursor state changes.
        if ((*(long*)THIS) == 0L) {
          throw new InvalidOperationException("Enumerator is older than references collection.");
        }

        Native.delete(m_CurRef);
        // Clearing after the delete means a second Reset deletes null rather than the same cursor
        // twice.
        m_CurRef = null;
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

    private EQ_TOKEN.TTokenRefList* m_Refs;

    private bool m_IsPersonal;

    public bool IsLinked {
      get {
        return !m_IsPersonal;
      }
    }

    public virtual bool IsSynchronized {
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
