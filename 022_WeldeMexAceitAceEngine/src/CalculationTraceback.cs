/*
 * Wraps a native TVariableWeb so managed callers can trace calculation dependencies: successors of
 * a named variable, addressed successors and direct predecessors of a row, learning and
 * shared-item flags for a row, and a row's learning properties. Each query forwards to m_Variables
 * and wraps any returned native pointer in a managed collection or LearningProperties object,
 * returning null when the native side returns null. The wrapper starts linked to the web it was
 * given; setting IsLinked to false moves it onto a private copy, and Dispose(true) hands teardown
 * to Cleanup.
 */
using System;
using System.Runtime.InteropServices;
using WeldeMex.Aceit.AcesFile;

namespace WeldeMex.Aceit.AceEngine
{
    public class CalculationTracebackBase
    {
        protected unsafe DbBucket* m_InternalRef;
    }

    public partial class CalculationTraceback : CalculationTracebackBase, IDisposable
    {
            /// <summary>
            /// Every query below dereferences this pointer, so it must be set before any of them is
            /// called; after IsLinked is set to false it points at the wrapper's own block.
            /// </summary>
            unsafe private TVariableWeb* m_Variables;
            /// <summary>
            /// False means m_Variables refers to shared native data, true means it refers to a
            /// block this wrapper allocated; the IsLinked setter only ever moves it from false to
            /// true.
            /// </summary>
            [MarshalAs(UnmanagedType.U1)]
            private bool m_IsPersonal = false;

            #region Referenced

            /// <summary>
            /// Resolves the name through FindVariable; an unknown name gives null rather than an
            /// empty collection, so callers must check for null.
            /// </summary>
            public unsafe ReferenceCollection GetDirectSuccessors(string VariableName)
            {
                Variable lxVariable;

                lxVariable = this.FindVariable(VariableName);
                if (lxVariable != null)
                {
                    return (new ReferenceCollection(lxVariable.References));
                }
                else
                {
                    return (null);
                }
            }

            #endregion

            #region Properties

            unsafe public bool IsLinked
            {
                [return: MarshalAs(UnmanagedType.U1)]
                get
                {
                    return !m_IsPersonal;
                }
                [param: MarshalAs(UnmanagedType.U1)]set
                {
                    // Only the linked-to-personal switch does anything: assigning true, or false
                    // when already personal, leaves the wrapper unchanged, so a wrapper can't be
                    // relinked.
                    if (!m_IsPersonal && !value)
                    {
                        // Reserves unmanaged memory of the native struct's size, then lets
                        // TVariableWeb_AS fill it from the current web; the pointer it returns
                        // becomes m_Variables, so later queries read the copy.
                        TVariableWeb* variables = (TVariableWeb*)Marshal.AllocHGlobal(sizeof(TVariableWeb)).ToPointer();
                        variables = variables->TVariableWeb_AS(m_Variables);
                        m_Variables = variables;
                        m_IsPersonal = true;
                    }
                }
            }
            #endregion

            #region InputsAndOutputs

            /// <summary>
            /// Same null convention as GetDirectSuccessors: a null native list yields null,
            /// otherwise the list pointer is wrapped.
            /// </summary>
            unsafe public ReferenceCollection GetAddressedSuccessors(int Row)
            {
                EQ_TOKEN.TTokenRefList* pAdrList = m_Variables->GetAddressedSuccessors(Row);

                if (pAdrList != null)
                {
                    return (new ReferenceCollection(pAdrList));
                }
                else
                {
                    return null;
                }
            }

            /// <summary>
            /// A null token list from the native side yields null; otherwise the list is wrapped in
            /// a VariableCollection.
            /// </summary>
            unsafe public VariableCollection GetDirectPredecessors(int Row)
            {
                TTokenList* pTokList = m_Variables->GetDirectPredecessors(Row);

                if (pTokList != null)
                {
                    return (new VariableCollection(pTokList));
                }
                else
                {
                    return null;
                }
            }

            [return: MarshalAs(UnmanagedType.U1)]
            unsafe public bool IsLearningRow(int Row)
            {
                return m_Variables->TVariableWeb_IsLearningRow(Row);
            }

            [return: MarshalAs(UnmanagedType.U1)]
            unsafe public bool IsSharedLearningRow(int Row)
            {
                return m_Variables->TVariableWeb_IsSharedLearningRow(Row);
            }

            unsafe public int FindMainSharedItem(int Row)
            {
                int match = -1;
                // Passes the native result through unchanged; no mapping of its value happens
                // here.
                match = m_Variables->TVariableWeb_FindMainSharedItem(Row);
                return match;

            }

            [return: MarshalAs(UnmanagedType.U1)]
            unsafe public bool IsMainSharedItem(int Row)
            {
                return m_Variables->TVariableWeb_IsMainSharedItem(Row);
            }

            [return: MarshalAs(UnmanagedType.U1)]
            unsafe public bool IsDepSharedItem(int Row)
            {
                return m_Variables->TVariableWeb_IsDepSharedItem(Row);
            }

            #endregion
            #region Learning

            unsafe public LearningProperties GetLearningProperties(int Row)
            {
                // A null LC_INFO pointer makes the caller get null instead of a LearningProperties
                // wrapper.
                LC_INFO* LCInfo = m_Variables->TVariableWeb_GetLearningProperties(Row);
                if (LCInfo == null)
                {
                    return null;
                }
                else
                {
                    return new LearningProperties(LCInfo);
                }
            }
            #endregion

            #region IDisposible
            /// <summary>
            /// Cleanup runs only when called with true from Dispose; a call with false does
            /// nothing.
            /// </summary>
            protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool isDisposing)
            {
                if (isDisposing)
                {
                    Cleanup();
                }
            }

            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }
            #endregion

    }
}
