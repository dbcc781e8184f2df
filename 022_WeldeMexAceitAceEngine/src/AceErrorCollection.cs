/*
 * Wraps a native error list as a non-synchronized ICollection whose SyncRoot is the wrapper
 * itself, and hands sort requests straight to native code. Sort casts SortOrder values to
 * TError.TSortOrder, so the numbers 1 to 4 must stay aligned with that native enum. IsLinked
 * reports whether the list is shared rather than owned.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class AceErrorCollection : AceErrorCollectionBase, ICollection, IDisposable {
    public enum SortOrder {
      BySeverity = 1,
      ByRow = 2,
      ByErrorCode = 3,
      ByMessage = 4
    }

    private bool m_IsPersonal;
    private TErrorList* m_Errors;

    /// <summary>
    /// Always false; callers needing thread safety must lock SyncRoot, which is this instance.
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
      [return: MarshalAs(UnmanagedType.U1)]
      get {
        return !m_IsPersonal;
      }
    }

    /// <summary>
    /// Passes both keys and both directions to the native sorter in one call, acting on the list in
    /// place.
    /// </summary>
    public void Sort(SortOrder FirstOrdering, bool IsFirstAscending, SortOrder SecondOrdering, bool IsSecondAscending) {
      Module1.SortErrors(m_Errors, (TError.TSortOrder)FirstOrdering, IsFirstAscending, (TError.TSortOrder)SecondOrdering, IsSecondAscending);
    }

    public void Sort(SortOrder Ordering, bool IsAscending) {
      Module1.SortErrors(m_Errors, (TError.TSortOrder)Ordering, IsAscending);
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
