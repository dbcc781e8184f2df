/*
 * Exposes a native variable web as managed objects: CalculationTraceback finds a named variable, a
 * Variable gives its name, row and references, and two collections enumerate native token and
 * reference lists. Each collection copies the list's Handle into a freshly allocated native record
 * and passes that record to its iterator. An iterator allocates its position on the first
 * MoveNext, steps it on later calls, and checks it against the list's Count on every Current read.
 * Wrappers flagged m_IsPersonal free their native memory on cleanup; the others only drop the
 * pointer.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace WeldeMex.Aceit.AceEngine
{
    // The rest of the traceback classes: the variables of the model's equations and the cells
    // that refer to them.
    public unsafe partial class CalculationTraceback
    {
        public CalculationTraceback(TVariableWeb* Variables)
        {
            m_Variables = Variables;
        }

        /// <summary>The variable of that name, or null when no row has it.</summary>
        public Variable FindVariable(string VariableName)
        {
            EQ_TOKEN* token = m_Variables->FindVariable(VariableName);
            // A null token from the native lookup becomes a null result rather than an empty
            // Variable.
            return token == null ? null : new Variable(token);
        }

        private void Cleanup()
        {
            // Memory is freed only when this wrapper owns it, but the pointer is cleared in both
            // cases.
            if (m_IsPersonal) Marshal.FreeHGlobal((IntPtr)m_Variables);
            m_Variables = null;
        }
    }

    public unsafe partial class Variable
    {
        public Variable(EQ_TOKEN* Token)
        {
            m_Variable = Token;
        }

        public string Name
        {
            get { return m_Variable->Text; }
        }

        /// <summary>The row the variable names.</summary>
        public int Row
        {
            get { return m_Variable->Row; }
        }

        /// <summary>The cells whose equations name this variable.</summary>
        internal EQ_TOKEN.TTokenRefList* References
        {
            get { return m_Variable->References(); }
        }

        private void Destroy()
        {
            if (m_IsPersonal) Native.delete(m_Variable);
            m_Variable = null;
        }
    }

    public unsafe partial class VariableCollection
    {
        public VariableCollection(TTokenList* Variables)
        {
            m_Vars = Variables;
            // The iterator receives this separate record, which carries the list's Handle, instead
            // of the TTokenList itself; Destroy frees the record.
            m_InternalRef = (CycleYield*)Native.@new((uint)sizeof(CycleYield));
            m_InternalRef->Handle = Variables->Handle;
        }

        public virtual IEnumerator GetEnumerator()
        {
            return new Iterator(m_InternalRef);
        }

        private void Destroy()
        {
            Native.delete(m_InternalRef);
            m_InternalRef = null;
        }

        public partial class Iterator
        {
            public virtual object Current
            {
                get
                {
                    // Throws before the first MoveNext, while m_CurVar is still null, and again
                    // once the index reaches Count. Each valid read wraps the token in a new
                    // Variable.
                    if (m_CurVar == null || m_CurVar->Index >= m_Vars->Count()) throw new InvalidOperationException("The iterator is not on a variable.");
                    return new Variable(m_Vars->At(m_CurVar->Index));
                }
            }

            public virtual bool MoveNext()
            {
                // The first call allocates the position and tests it as allocated; later calls
                // step it by one. With an index starting at 0 and three variables, the calls
                // return true, true, true, then false.
                if (m_CurVar == null) m_CurVar = (NativeVariableItem.const_iterator*)Native.@new((uint)sizeof(NativeVariableItem.const_iterator));
                else m_CurVar->Index++;
                return m_CurVar->Index < m_Vars->Count();
            }

            private void Destroy()
            {
                Native.delete(m_CurVar);
                Native.delete(m_Vars);
                m_CurVar = null;
                m_Vars = null;
            }
        }
    }

    public unsafe partial class ReferenceCollection
    {
        public ReferenceCollection(EQ_TOKEN.TTokenRefList* References)
        {
            m_Refs = References;
            m_InternalRef = (RowRef*)Native.@new((uint)sizeof(RowRef));
            m_InternalRef->Handle = References->Handle;
        }

        public virtual int Count
        {
            // Count reads from the allocated record that carries the copied Handle, while the
            // iterator checks its bounds against m_Refs.
            get { return m_InternalRef->Count(); }
        }

        public virtual IEnumerator GetEnumerator()
        {
            return new Iterator(m_InternalRef);
        }

        private void Destroy()
        {
            Native.delete(m_InternalRef);
            m_InternalRef = null;
        }

        public partial class Iterator
        {
            public virtual object Current
            {
                get
                {
                    if (m_CurRef == null || m_CurRef->Index >= m_Refs->Count()) throw new InvalidOperationException("The iterator is not on a reference.");
                    // Every reference is reported against TCase.TEntry.TOTAL_ENTRY, with its row
                    // taken from RowAt at the current index.
                    return new Reference(m_Refs->RowAt(m_CurRef->Index), TCase.TEntry.TOTAL_ENTRY);
                }
            }

            public virtual bool MoveNext()
            {
                if (m_CurRef == null) m_CurRef = (std.NativeReference*)Native.@new((uint)sizeof(std.NativeReference));
                else m_CurRef->Index++;
                return m_CurRef->Index < m_Refs->Count();
            }

            private void Destroy()
            {
                Native.delete(m_CurRef);
                Native.delete(m_Refs);
                m_CurRef = null;
                m_Refs = null;
            }
        }
    }

    public unsafe partial class LearningProperties
    {
        public LearningProperties(LC_INFO* Info)
        {
            m_Info = Info;
        }

        private void Cleanup()
        {
            if (m_IsPersonal) Marshal.FreeHGlobal((IntPtr)m_Info);
            m_Info = null;
        }
    }
}
