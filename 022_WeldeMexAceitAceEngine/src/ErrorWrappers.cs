/*
 * Lets .NET code enumerate the errors the engine lists for a model's last calculation, one
 * AceError wrapper per native error. The collection passes its list pointer to its Iterator under
 * another pointer type, and the iterator casts it back. The iterator moves a natively allocated
 * index, and IsFirstTime keeps the first MoveNext on the starting entry.
 */
using System;
using System.Collections;

namespace WeldeMex.Aceit.AceEngine
{
    // The rest of the error classes: the errors of a model's last calculation.
    public unsafe partial class AceErrorCollection
    {
        public AceErrorCollection(TErrorList* Errors)
        {
            m_Errors = Errors;
            // This cast copy exists only to be handed to the iterator, which reads it back as a
            // TErrorList.
            m_InternalRef = (AxisKey*)Errors;
        }

        public virtual int Count
        {
            get { return m_Errors->Count(); }
        }

        public virtual void CopyTo(Array array, int index)
        {
            // The errors are written in list order from index on, so the array needs room for
            // Count of them.
            foreach (AceError e in this) array.SetValue(e, index++);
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
            public Iterator(AxisKey* Source)
            {
                m_Errors = Source;
                m_CreateTime = DateTime.Now.Ticks;
                Reset();
            }

            private object GetCurrent()
            {
                // Current throws before the first MoveNext or once the index has passed the list's
                // current Count.
                if (IsFirstTime || m_CurError->Index >= ((TErrorList*)m_Errors)->Count()) throw new InvalidOperationException("The iterator is not on an error.");
                return new AceError(((TErrorList*)m_Errors)->At(m_CurError->Index));
            }

            public virtual bool MoveNext()
            {
                // The list's Count is read anew on every call rather than cached.
                if (IsFirstTime) IsFirstTime = false; else m_CurError->Index++;
                return m_CurError->Index < ((TErrorList*)m_Errors)->Count();
            }

            public virtual void Reset()
            {
                Destroy();
                // A fresh native position replaces the freed one, and IsFirstTime means the next
                // MoveNext does not advance.
                m_CurError = (std.NativeErrorItem*)Native.@new((uint)sizeof(std.NativeErrorItem));
                IsFirstTime = true;
            }

            private void Destroy()
            {
                Native.delete(m_CurError);
                m_CurError = null;
            }
        }
    }

    public unsafe partial class AceError
    {
        public AceError(TError* Error)
        {
            m_Error = Error;
        }

        /// <summary>The row the error is in, or NotRowError.</summary>
        public int Row
        {
            get { return m_Error->Row; }
        }

        public string Message
        {
            get { return m_Error->Text; }
        }

        private void Destroy()
        {
            // The native error is freed only when m_IsPersonal is set, meaning this wrapper owns
            // it. Otherwise the pointer is dropped and the engine keeps the memory.
            if (m_IsPersonal) Native.delete(m_Error);
            m_Error = null;
        }
    }
}
