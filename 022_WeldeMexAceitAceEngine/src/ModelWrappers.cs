using System;
using System.Collections;

namespace WeldeMex.Aceit.AceEngine
{
    // The rest of Model and Row: the model's making, its collection members, and the engine's
    // parts that hang off it (cases, results, errors, traceback, properties).
    public unsafe partial class Model
    {
        /// <summary>A new, empty model in the engine.</summary>
        public Model()
        {
            m_Items = TItemManager.Create();
        }

        public virtual int Count
        {
            get { return m_Items->Count(); }
        }

        public virtual void CopyTo(Array array, int index)
        {
            foreach (Row row in this) array.SetValue(row, index++);
        }

        public virtual IEnumerator GetEnumerator()
        {
            return new Iterator(this);
        }

        /// <summary>Calculates the case; false when the engine reports errors (see Errors).</summary>
        public bool Calculate(int CaseID)
        {
            return m_Items->Calculate(CaseID);
        }

        public CaseInputsCollection Cases
        {
            get { return new CaseInputsCollection(m_Items->Cases()); }
        }

        public ResultsCollection Results
        {
            get { return new ResultsCollection(m_Items->Results()); }
        }

        public AceErrorCollection Errors
        {
            get { return new AceErrorCollection(m_Items->Errors()); }
        }

        public CalculationTraceback Traceback
        {
            get { return new CalculationTraceback(m_Items->Variables()); }
        }

        public ModelProperties Properties
        {
            get { return new ModelProperties(m_Items->Properties()); }
        }

        /// <summary>The engine keeps the model's data; the wrapper lets go of it.</summary>
        private void DisposeManaged()
        {
            m_Items = null;
        }

        public partial class Iterator
        {
            public Iterator(Model Source)
            {
                m_Items = (ItemIterator*)Native.@new((uint)sizeof(ItemIterator));
                m_Items->Handle = Source.m_Items->Handle;
                m_CreateTime = DateTime.Now.Ticks;
                m_Position = -1;
            }

            private object GetCurrent()
            {
                {
                    TItem* item = Module1.azf((TItemManager*)m_Items, m_Position);
                    if (item == null) throw new InvalidOperationException("The iterator is not on a row.");
                    return new Row(item);
                }
            }

            public virtual bool MoveNext()
            {
                return ++m_Position < ((TItemManager*)m_Items)->Count();
            }

            public virtual void Reset()
            {
                m_Position = -1;
            }

            private void DisposeManaged()
            {
                Native.delete(m_Items);
                m_Items = null;
            }
        }
    }

    public unsafe partial class Row
    {
        public Row(TItem* Item)
        {
            m_Item = Item;
        }

        /// <summary>The row's place in the model now (it follows the row when rows move).</summary>
        public int Position
        {
            get { return m_Item->Index; }
        }

        public int Indent
        {
            get { return m_Item->Row.Indent; }
        }

        /// <summary>The attribute's value as the row itself holds it, or null.</summary>
        public string GetAttribute(int AttrID)
        {
            return m_Item->GetAttribute(AttrID);
        }

        /// <summary>Sets the row's own attribute; null clears it, so it is inherited again.</summary>
        public void SetAttribute(int AttrID, string Value)
        {
            m_Item->SetAttribute(AttrID, Value);
        }

        private void Cleanup()
        {
            Native.delete(m_Item);
            m_Item = null;
        }
    }
}
