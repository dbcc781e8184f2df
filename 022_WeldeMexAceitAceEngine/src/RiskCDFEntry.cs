/*
 * Holds one point of a cumulative distribution as a confidence and a value, both doubles that
 * default to 0.0, with a copy constructor that duplicates both fields. Dispose(bool) is empty,
 * since the class holds no native state, and the properties read and write the fields with no
 * range checks.
 */
using System;
using WeldeMex.Aceit.AceEngine;

namespace WeldeMex.Aceit.AceEngine {
  unsafe public class RiskCDFEntry : IDisposable {
    private double m_Confidence;

    private double m_Value;

    public RiskCDFEntry(double NewConf, double NewVal) {
      m_Confidence = NewConf;
      m_Value = NewVal;
    }

    /// <summary>
    /// A null Source throws NullReferenceException before either field is set.
    /// </summary>
    public RiskCDFEntry(RiskCDFEntry Source) {
      m_Confidence = Source.m_Confidence;
      m_Value = Source.m_Value;
    }

    public RiskCDFEntry() {
      m_Confidence = 0.0;
      m_Value = 0.0;
    }

    public double Confidence {
      get {
        return m_Confidence;
      }

      set {
        m_Confidence = value;
      }
    }

    public double Value {
      get {
        return m_Value;
      }

      set {
        m_Value = value;
      }
    }

    protected virtual void Dispose(bool disposing) {
    }

    public void Dispose() {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
  }
}
