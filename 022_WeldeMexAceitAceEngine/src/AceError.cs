/*
 * Wraps a native error record held through a raw pointer, exposing its integer code and letting a
 * caller detach from shared native data. ErrorCode reads and writes the first four bytes of the
 * record in place, so while the wrapper is linked a write changes the record every other holder
 * sees. Setting IsLinked to false allocates a 0x80-byte block, fills it from the current record
 * with TError.Copy and marks the wrapper personal. Dispose(true) routes into Destroy.
 */
using System;
using System.Runtime.InteropServices;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public partial class AceError : NativeObject, IDisposable {
    /// <summary>
    /// True once this wrapper points at its own block rather than at shared native data.
    /// </summary>
    private bool m_IsPersonal;
    private TError* m_Error;
    public static int NotRowError = -1;

    public enum Code {
      NoError = 0,
      InternalFailure = 8,
      CannotAccessConverter = 012,
      CannotConvertSession = 013,
      InvalidLicense = 021,
      CannotOpenSession = 0x17,
      FileUnsupportedByLicense = 24,
      PasswordNotValid = 38,
      UserCancelled = 14,
      InvalidFilePath = 39,
      CannotSaveSession = 40,
      CannotSaveEncryptedSession = 41
    }

    public enum SeverityLevel {
      Fatal = 1,
      Warning = 2,
      Information = 3,
      Ignore = 99,
      Unknown = 98,
      UnusedVariable = 99
    }

    public int ErrorCode {
      get {
        return *(int*)m_Error;
      }

      set {
        *(int*)m_Error = value;
      }
    }

    public bool IsLinked {
      get {
        return !m_IsPersonal;
      }

      // Work happens only on the linked-to-detached change; setting true, or false when already
      // personal, leaves everything as it is.
      set {
        if (!m_IsPersonal && !value) {
          TError* newError = (TError*)Native.@new((uint)(0x80UL));
          bool constructed = false;

          try {
            m_Error = newError != null ? TError.Copy(newError, m_Error) : null;
            constructed = true;
          }
          finally {
            // If Copy throws, the new block is freed and m_Error still points at the shared
            // record, and m_IsPersonal stays false because the exception skips the line below.
            if (!constructed) {
              Native.delete(newError);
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

namespace std {
  /// <summary>
  /// The fixed 32-byte size keeps the managed view of the block the same size as the native one
  /// whatever fields are declared.
  /// </summary>
  [StructLayout(LayoutKind.Sequential, Size = 32)]
  unsafe internal struct NativeBlock {
    private long m_Data;

    public static void Release(NativeBlock* block) {
      Module1.ReleaseBlock(block, true, 0UL);
    }
  }
}
