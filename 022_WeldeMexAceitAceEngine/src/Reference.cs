/*
 * Plain mutable pair of row and column numbers with no validation, so any int, including negative
 * values, is stored as given.
 */
namespace WeldeMex.Aceit.AceEngine {
  public class Reference {
    private int m_Row;

    private int m_Column;

    public Reference(int Row, int Column) {
      m_Row = Row;
      m_Column = Column;
    }

    public int Row {
      get {
        return m_Row;
      }

      set {
        m_Row = value;
      }
    }

    public int Column {
      get {
        return m_Column;
      }

      set {
        m_Column = value;
      }
    }
  }
}
