/*
 * Small data carriers: Cell identifies a cell by a row's external code and a column ID,
 * CaseUpdateArgs carries a row and case ID as event data, and NativeEntryBase holds a native
 * pointer for derived wrappers. Cell and CaseUpdateArgs expose only getters, so their values are
 * fixed at construction.
 */
using System;

namespace WeldeMex.Aceit.AceEngine
{
    public class Cell
    {
        private int m_ColID;
        private string m_RowExtCode;

        public Cell(string Code, int ColID)
        {
            m_RowExtCode = Code;
            m_ColID = ColID;
        }

        public string RowCode
        {
            get { return m_RowExtCode; }
        }

        public int ColumnID
        {
            get { return m_ColID; }
        }
    }

    public class CaseUpdateArgs : EventArgs
    {
        private int m_Row;
        private int m_CaseID;

        public CaseUpdateArgs(int Row, int CaseID)
        {
            m_Row = Row;
            m_CaseID = CaseID;
        }

        public int Row
        {
            get { return m_Row; }
        }

        public int CaseID
        {
            get { return m_CaseID; }
        }
    }

    public class NativeEntryBase
    {
        protected unsafe EventOrigin* m_InternalRef;
    }
}
