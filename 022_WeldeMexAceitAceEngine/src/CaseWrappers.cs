/*
 * Lets .NET code read a model's cases and each case's input entries through the engine's native
 * case manager and case objects. Each collection keeps its native pointer twice: once typed, and
 * once cast to an unrelated pointer type that it hands to its Iterator, which casts it back. An
 * iterator allocates a native iterator struct with Native.@new and uses only its Index.
 * IsFirstTime keeps the first MoveNext from advancing. Every Current builds a new wrapper around
 * the engine's own case or entry pointer.
 */
using System;
using System.Collections;

namespace WeldeMex.Aceit.AceEngine
{
    // The rest of the case classes: a model's cases, and a case's input entries.
    public unsafe partial class CaseInputsCollection
    {
        public CaseInputsCollection(TCaseManager* Cases)
        {
            m_Cases = Cases;
            // The same pointer is stored under another type. Only the iterator reads it, after
            // casting it back to TCaseManager.
            m_InternalRef = (BlobToken*)Cases;
        }

        public virtual int Count
        {
            // Count is read from the engine on every call, so it reflects cases added since the
            // collection was made.
            get { return m_Cases->Count(); }
        }

        /// <summary>Adds an empty case; the engine gives it the next case ID.</summary>
        public CaseInputs Add(string Title, string Description)
        {
            // The new wrapper points at the case the engine created. It is not a copy.
            return new CaseInputs(m_Cases->Add(Title, Description));
        }

        public virtual void CopyTo(Array array, int index)
        {
            // The array needs room for Count items from index on; the cases are written in
            // enumeration order.
            foreach (CaseInputs c in this) array.SetValue(c, index++);
        }

        public virtual IEnumerator GetEnumerator()
        {
            return new Iterator(m_InternalRef);
        }

        private void Destroy()
        {
        }

        public partial class Iterator
        {
            public Iterator(BlobToken* Source)
            {
                m_Cases = Source;
                // The creation time is recorded in ticks. Reset then allocates the native position
                // the iterator moves.
                m_CreateTime = DateTime.Now.Ticks;
                Reset();
            }

            private object GetCurrent()
            {
                // Current is refused before the first MoveNext and after the last case, so a
                // finished enumeration throws rather than reading past the end.
                if (IsFirstTime || m_CurCaseID->Index >= ((TCaseManager*)m_Cases)->Count()) throw new InvalidOperationException("The iterator is not on a case.");
                return new CaseInputs(((TCaseManager*)m_Cases)->At(m_CurCaseID->Index));
            }

            public virtual bool MoveNext()
            {
                // The first call keeps the starting index and each later call adds one. Count is
                // re-read each time, so cases added during the enumeration are reached.
                if (IsFirstTime) IsFirstTime = false; else m_CurCaseID->Index++;
                return m_CurCaseID->Index < ((TCaseManager*)m_Cases)->Count();
            }

            public virtual void Reset()
            {
                Destroy();
                // The old native position is freed before a new one is allocated, and IsFirstTime
                // makes the next MoveNext stay on the starting index.
                m_CurCaseID = (std.NativeCaseId*)Native.@new((uint)sizeof(std.NativeCaseId));
                IsFirstTime = true;
            }

            private void Destroy()
            {
                // The pointer is set to null after the free, so the memory is released only once.
                Native.delete(m_CurCaseID);
                m_CurCaseID = null;
            }
        }
    }

    public unsafe partial class CaseInputs
    {
        public CaseInputs(TCase* Case)
        {
            m_Case = Case;
            m_InternalRef = (BoundsEntry*)Case;
        }

        public int ID
        {
            get { return m_Case->Id(); }
        }

        public virtual int Count
        {
            get { return m_Case->Count(); }
        }

        /// <summary>Puts a copy of the entry into the case.</summary>
        public void Add(Entry NewEntry)
        {
            // Only the wrapped native entry is passed; the Entry object itself is not kept by the
            // case.
            m_Case->Add(NewEntry.NativeEntry);
        }

        public virtual void CopyTo(Array array, int index)
        {
            foreach (Entry e in this) array.SetValue(e, index++);
        }

        public virtual IEnumerator GetEnumerator()
        {
            return new Iterator(m_InternalRef);
        }

        private void Destroy()
        {
        }

        public partial class Entry
        {
            internal TCase.TEntry* NativeEntry
            {
                get { return m_Entry; }
            }

            public int Row
            {
                // The setters write through the native pointer, so changing an Entry obtained from
                // enumeration changes the entry the case holds.
                get { return m_Entry->Row; }
                set { m_Entry->Row = value; }
            }

            /// <summary>TOTAL_ENTRY for the row's total.</summary>
            public int Column
            {
                get { return m_Entry->Column; }
                set { m_Entry->Column = value; }
            }

            public double Value
            {
                get { return m_Entry->Value; }
                set { m_Entry->Value = value; }
            }

            public Type EntryType
            {
                // The native type is an int, cast to and from the Type enum without a range check.
                get { return (Type)m_Entry->Type; }
                set { m_Entry->Type = (int)value; }
            }
        }

        public partial class Iterator
        {
            public Iterator(BoundsEntry* Source)
            {
                m_Case = Source;
                m_CreateTime = DateTime.Now.Ticks;
                Reset();
            }

            private object GetCurrent()
            {
                if (IsFirstTime || m_CurEntry->Index >= ((TCase*)m_Case)->Count()) throw new InvalidOperationException("The iterator is not on an entry.");
                return new Entry(((TCase*)m_Case)->At(m_CurEntry->Index));
            }

            public virtual bool MoveNext()
            {
                if (IsFirstTime) IsFirstTime = false; else m_CurEntry->Index++;
                return m_CurEntry->Index < ((TCase*)m_Case)->Count();
            }

            public virtual void Reset()
            {
                Destroy();
                m_CurEntry = (TCase.iterator*)Native.@new((uint)sizeof(TCase.iterator));
                IsFirstTime = true;
            }

            private void Destroy()
            {
                Native.delete(m_CurEntry);
                m_CurEntry = null;
            }
        }
    }
}
