/*
 * Defines event args carrying one log message, and a holder of project settings that keeps dates,
 * flags and years as unparsed text.
 */
using System;

namespace TPDomain
{
  public class TPData_LogMsgEvenArgs : EventArgs
  {
    public string Msg { get; private set; }
    public TPData_LogMsgEvenArgs(string inMsg)
    {
      Msg = inMsg;
    }
  }

  public class ProjectProperties
  {
    public string ProjectName { get; set; }
    public string Country { get; set; }
    public string StartDate { get; set; }
    public string EndDate { get; set; }
    public string FiscalYear { get; set; }
    public string ApplyEscalation { get; set; }
    public string OutputYear { get; set; }

    /// <summary>
    /// Every property starts as an empty string rather than null, so string methods called on a
    /// fresh instance don't throw.
    /// </summary>
    public ProjectProperties()
    {
      this.ProjectName = string.Empty;
      this.Country = string.Empty;
      this.StartDate = string.Empty;
      this.EndDate = string.Empty;
      this.FiscalYear = string.Empty;
      this.ApplyEscalation = string.Empty;
      this.OutputYear = string.Empty;
    }
  }
}
