/*
 * Wraps further native engine objects (configurations, properties, columns, sections, risk
 * specifications, groups and formats) and gives the collections .NET enumeration. Most collections
 * hand their native pointer, cast to another pointer type, to an Iterator that casts it back. The
 * Iterator either moves a natively allocated index, using IsFirstTime so the first MoveNext stays
 * put, or moves a plain integer index. Release methods differ. Some only drop the pointer and
 * leave the memory to the engine. ModelProperties, RiskGroup and the iterators free what they
 * allocated. SectionCollection frees its array only when m_IsPersonal is set.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace WeldeMex.Aceit.AceEngine
{
    // The rest of the configuration, column, section, risk, distribution and format classes: their making,
    // collection members and release.
    public unsafe partial class CaseConfiguration
    {
        public CaseConfiguration(TConfiguration* Config)
        {
            m_Config = Config;
        }

        private void Destroy()
        {
            // Only the pointer is dropped; the configuration stays owned by the engine's
            // configuration manager.
            m_Config = null;
        }
    }

    public unsafe partial class ModelProperties
    {
        /// <summary>
        /// The base class gets null; this wrapper's own native properties pointer is kept in
        /// m_MPConfig.
        /// </summary>
        public ModelProperties(TModelProperties* Properties) : base(null)
        {
            m_MPConfig = Properties;
        }

        private void Destroy()
        {
            // Unlike the other configuration wrappers, this one frees the native properties object
            // it wraps.
            Native.delete(m_MPConfig);
            m_MPConfig = null;
        }
    }

    public unsafe partial class CaseConfigurationCollection
    {
        public CaseConfigurationCollection(TConfigManager* Configs)
        {
            m_Configs = Configs;
            m_InternalRef = (BoxOffset*)Configs;
        }

        public virtual int Count
        {
            // Count reads the manager's pointer list directly, so it always matches what the
            // iterator walks.
            get { return m_Configs->List.Count; }
        }

        public virtual void CopyTo(Array array, int index)
        {
            foreach (CaseConfiguration c in this) array.SetValue(c, index++);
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
            public Iterator(BoxOffset* Source)
            {
                m_Configs = Source;
                Reset();
            }

            private object GetCurrent()
            {
                // The list holds raw pointers. Each one is cast to a configuration and wrapped
                // when it becomes Current.
                List<IntPtr> list = ((TConfigManager*)m_Configs)->List;
                if (IsFirstTime || m_CurConfig->Index >= list.Count) throw new InvalidOperationException("The iterator is not on a configuration.");
                return new CaseConfiguration((TConfiguration*)list[m_CurConfig->Index]);
            }

            public virtual bool MoveNext()
            {
                // The first call keeps the starting index, and later calls add one. The list's
                // Count is read again each time.
                if (IsFirstTime) IsFirstTime = false; else m_CurConfig->Index++;
                return m_CurConfig->Index < ((TConfigManager*)m_Configs)->List.Count;
            }

            public virtual void Reset()
            {
                Destroy();
                // Reset frees the old native position and allocates a new one. Unlike the case
                // iterators, this iterator records no creation time.
                m_CurConfig = (NativeConfigIterator.iterator*)Native.@new((uint)sizeof(NativeConfigIterator.iterator));
                IsFirstTime = true;
            }

            private void Destroy()
            {
                Native.delete(m_CurConfig);
                m_CurConfig = null;
            }
        }
    }

    public unsafe partial class CaivConfiguration
    {
        public CaivConfiguration(TIceCaivOptions* Options)
        {
            m_Options = Options;
        }

        private void Destroy()
        {
            m_Options = null;
        }
    }

    public unsafe partial class Column
    {
        public Column(TColumn* Column)
        {
            m_Column = Column;
        }

        private void Cleanup()
        {
            // The column belongs to the engine's column manager, so only the reference is dropped.
            m_Column = null;
        }
    }

    public unsafe partial class ColumnCollection
    {
        public ColumnCollection(TColumnManager* Columns)
        {
            m_Columns = Columns;
            m_InternalRef = (QueryRecord*)Columns;
        }

        public virtual int Count
        {
            get { return m_Columns->Count(); }
        }

        public virtual void CopyTo(Array array, int index)
        {
            foreach (Column c in this) array.SetValue(c, index++);
        }

        public virtual IEnumerator GetEnumerator()
        {
            return new Iterator(m_InternalRef);
        }

        private void Cleanup()
        {
        }

        public partial class Iterator
        {
            public Iterator(QueryRecord* Source)
            {
                m_Columns = Source;
                Reset();
            }

            private object GetCurrent()
            {
                if (IsFirstTime || m_CurColumn->Index >= ((TColumnManager*)m_Columns)->Count()) throw new InvalidOperationException("The iterator is not on a column.");
                // Current wraps the manager's column at the iterator's index. Before the first
                // MoveNext or past the end it throws instead.
                return new Column(((TColumnManager*)m_Columns)->TColumnManager_RefColumn(m_CurColumn->Index));
            }

            public virtual bool MoveNext()
            {
                if (IsFirstTime) IsFirstTime = false; else m_CurColumn->Index++;
                return m_CurColumn->Index < ((TColumnManager*)m_Columns)->Count();
            }

            public virtual void Reset()
            {
                Cleanup();
                m_CurColumn = (TColumnManager.iterator*)Native.@new((uint)sizeof(TColumnManager.iterator));
                IsFirstTime = true;
            }

            private void Cleanup()
            {
                Native.delete(m_CurColumn);
                m_CurColumn = null;
            }
        }
    }

    public unsafe partial class SectionCollection
    {
        public SectionCollection(TSectionArray* Sections)
        {
            m_Sections = Sections;
            m_InternalRef = (EnumNode*)Sections;
        }

        public virtual int Count
        {
            get { return m_Sections->List.Count; }
        }

        public virtual void CopyTo(Array array, int index)
        {
            // The list already holds managed Section objects, so they are copied into the array as
            // they are, with no new wrappers.
            m_Sections->List.ToArray().CopyTo(array, index);
        }

        public virtual IEnumerator GetEnumerator()
        {
            return new Iterator(m_InternalRef);
        }

        private void Cleanup()
        {
            // The section array is freed only when this collection owns it, as m_IsPersonal
            // records. Otherwise only the pointer is dropped.
            if (m_IsPersonal) Marshal.FreeHGlobal((IntPtr)m_Sections);
            m_Sections = null;
        }

        public partial class Iterator
        {
            private object GetCurrent()
            {
                List<Section> list = ((TSectionArray*)m_Sections)->List;
                // The index is checked on both sides, so Current throws before the first MoveNext
                // (index below 0) and after the last section.
                if (m_SectionIndex < 0 || m_SectionIndex >= list.Count) throw new InvalidOperationException("The iterator is not on a section.");
                return list[m_SectionIndex];
            }

            public virtual bool MoveNext()
            {
                // Each call adds one before comparing, so a section list of length 2 yields true
                // twice, for indexes 0 and 1, and then false.
                return ++m_SectionIndex < ((TSectionArray*)m_Sections)->List.Count;
            }

            private void Cleanup()
            {
                Marshal.FreeHGlobal((IntPtr)m_Sections);
                m_Sections = null;
            }
        }
    }

    public unsafe partial class RiskSpecification
    {
        public RiskSpecification(TRiskCDFSpec* Spec)
        {
            m_Spec = Spec;
        }

        public RiskCDFEntry GetCDFEntry(int Index)
        {
            // The first two numbers of the returned point become the entry's two values, in that
            // order.
            double[] point = Module1.GetCDFPoint(m_Spec, Index);
            return new RiskCDFEntry(point[0], point[1]);
        }

        private void Destroy()
        {
            m_Spec = null;
        }
    }

    public unsafe partial class RiskSpecificationCollection
    {
        public RiskSpecificationCollection(TRiskSpecList* Specs)
        {
            m_Specs = Specs;
            m_InternalRef = (RiskSpecHandle*)Specs;
        }

        public virtual int Count
        {
            // Count rebuilds the list of specification pointers through Module1.RiskSpecs on every
            // call.
            get { return Module1.RiskSpecs(m_Specs).Count; }
        }

        public virtual void CopyTo(Array array, int index)
        {
            foreach (RiskSpecification s in this) array.SetValue(s, index++);
        }

        public virtual IEnumerator GetEnumerator()
        {
            return new Iterator(m_InternalRef);
        }

        private void DisposeManaged()
        {
        }

        public partial class Iterator
        {
            public Iterator(RiskSpecHandle* Source)
            {
                m_SpecList = Source;
                Reset();
            }

            private object GetCurrent()
            {
                // The pointer list is fetched again for each Current, and each pointer is wrapped
                // as a RiskSpecification.
                List<IntPtr> specs = Module1.RiskSpecs((TRiskSpecList*)m_SpecList);
                if (IsFirstTime || m_CurSpec->Index >= specs.Count) throw new InvalidOperationException("The iterator is not on a specification.");
                return new RiskSpecification((TRiskCDFSpec*)specs[m_CurSpec->Index]);
            }

            public virtual bool MoveNext()
            {
                // The first call stays on the starting index, later calls add one. The bound comes
                // from a fresh RiskSpecs list each time.
                if (IsFirstTime) IsFirstTime = false; else m_CurSpec->Index++;
                return m_CurSpec->Index < Module1.RiskSpecs((TRiskSpecList*)m_SpecList).Count;
            }

            public virtual void Reset()
            {
                DisposeManaged();
                m_CurSpec = (RiskSpecNative.iterator*)Native.@new((uint)sizeof(RiskSpecNative.iterator));
                IsFirstTime = true;
            }

            private void DisposeManaged()
            {
                Native.delete(m_CurSpec);
                m_CurSpec = null;
            }
        }
    }

    public unsafe partial class RiskGroup
    {
        /// <summary>A correlation group of the distribution generator.</summary>
        public RiskGroup(string Name)
        {
            // The group is allocated natively by this wrapper, which frees it in Cleanup.
            m_Group = (TRiskGroup*)Native.@new((uint)sizeof(TRiskGroup));
            // The name is handed to Native.Put, and the handle it returns is stored in the group.
            m_Group->Handle = Native.Put(Name);
        }

        private void Cleanup()
        {
            // The group allocated in the constructor is freed here, and the pointer is set to null
            // so it is not freed twice.
            Native.delete(m_Group);
            m_Group = null;
        }
    }

    public partial class DistributionGenerator
    {
        /// <summary>
        /// Draws Iterations values of the spec ("Triangular(low,high)", "Uniform(low,high)" or
        /// "Normal(se)", as factors of the point estimate) times the point estimate.
        /// </summary>
        public List<double> Generate(string spec, double PtEst)
        {
            List<double> sample = new List<double>();
            // Each factor drawn by SampleRisk is scaled by the point estimate. Factors 0.9 and 1.2
            // with PtEst 100 give 90 and 120. Each call passes a fresh NextRNum() value along with
            // m_Iterations.
            foreach (double factor in Module1.SampleRisk(spec, m_Iterations, NextRNum())) sample.Add(factor * PtEst);
            return sample;
        }
    }

    public unsafe partial class SessionFormat
    {
        public SessionFormat(TSessionFormat* Formatter)
        {
            m_Formatter = Formatter;
        }

        private void DisposeManaged()
        {
            // The formatter belongs to the engine, so only the reference is dropped.
            m_Formatter = null;
        }
    }

    public unsafe partial class RowFormat
    {
        public RowFormat(TSmartRowFormat* Format)
        {
            m_Format = Format;
        }

        private void Cleanup()
        {
            m_Format = null;
        }
    }
}
