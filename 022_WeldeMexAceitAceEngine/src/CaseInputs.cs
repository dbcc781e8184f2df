/*
 * Wraps a native case, returning its title and description as managed strings, and nests an Entry
 * type that owns its own native block for one case entry plus an Iterator over the case's entries.
 * Entry constructors allocate a 0x68-byte block and fill it either from a given source entry or
 * with no source. Entry.Destroy releases the block once and nulls the pointer, so repeated Dispose
 * calls do nothing. The case wrapper reports sharing through IsLinked and is a non-synchronized
 * ICollection.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class CaseInputs : CaseInputsBase, ICollection, IDisposable {
    unsafe public partial class Entry : IDisposable {
      public enum Type {
        Input,
        Actual,
        Override
      }

      public static int TOTAL_ENTRY = TCase.TEntry.TOTAL_ENTRY;

      private TCase.TEntry* m_Entry;

      /// <summary>
      /// Allocates this entry's 0x68-byte native block and fills it from Source with
      /// TCase.TEntry.Copy; if new returns null, m_Entry is left null.
      /// </summary>
      public Entry(TCase.TEntry* Source) {
        TCase.TEntry* newEntry = (TCase.TEntry*)Native.@new((uint)(0x68UL));
        bool constructed = false;

        try {
          m_Entry = newEntry != null ? TCase.TEntry.Copy(newEntry, Source) : null;
          constructed = true;
        }
        finally {
          // When Copy throws, the unused block is freed and the exception propagates, so a failed
          // construction never keeps a half-built native entry.
          if (!constructed) {
            Native.delete(newEntry);
          }
        }
      }

      /// <summary>
      /// Same allocation and cleanup as the Source constructor, but Copy is called with no source.
      /// </summary>
      public Entry() {
        TCase.TEntry* newEntry = (TCase.TEntry*)Native.@new((uint)(0x68UL));
        bool constructed = false;

        try {
          m_Entry = newEntry != null ? TCase.TEntry.Copy(newEntry) : null;
          constructed = true;
        }
        finally {
          if (!constructed) {
            Native.delete(newEntry);
          }
        }
      }

      unsafe private void Destroy() {
        TCase.TEntry* THIS = m_Entry;

        // The null check plus the reset below make Destroy idempotent: a second Dispose finds
        // m_Entry null and skips DeleteEntry.
        if (THIS != null) {
          Module1.DeleteEntry(THIS, 1U);
          m_Entry = null;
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

    unsafe public partial class Iterator : IEnumerator, IDisposable {
      private long m_CreateTime;

      private BoundsEntry* m_Case;
      private TCase.iterator* m_CurEntry;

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

    private TCase* m_Case;

    private bool m_IsPersonal;

    public string Title {
      get {
        // Builds a new managed string from the native text on every read, so each get returns a
        // separate string object.
        return new string(Module1.GetCaseTitle(m_Case));
      }
    }

    public string Description {
      get {
        return new string(Module1.GetCaseDescription(m_Case));
      }
    }

    public bool IsLinked {
      get {
        return !m_IsPersonal;
      }
    }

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
