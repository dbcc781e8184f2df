/*
 * Declares the Srr contracts: a calibration engine returning hours keyed by string, a bridge that
 * builds a project from capabilities (passed by ref, so they may be replaced), input data and
 * activities and reads worksheet data as three 2-D arrays, and a step writing an output file.
 */
using System;
using System.Collections.Generic;
using LanviNia;

namespace CalmeBexApiBL
{
    public interface ISrrCailbrationEngine
    {
        SortedDictionary<string, double> GetHoursForAssembly();
    }

    public interface ITruePlanningBridge
    {
        SortedDictionary<string, List<CalibrationAttemptData>> CreateTPProjectForCap(string fileSavePath, string projName,
            ref SortedDictionary<string, Capability> caps, SortedDictionary<string, SortedDictionary<string, object>> inputData,
                ISrrCailbrationEngine calibrationEngine, List<SrrTPActivity> devActs);

        Tuple<object[,], object[,], object[,]> GetWorksheetData(string fileName);
    }

    public interface ISrrData
    {
        void GetSrrData(CalmeBexGenMsg msgGen, string targetExcelFile, string outputFileName, string TPVersion);
    }
}
