using System;
using System.Collections.Generic;
using System.Linq;

using System.Data;

using Accord.Math;
using Accord.Statistics.Analysis;

namespace EvroRix
{
    /// <summary>
    /// Builds a correlation matrix for the selected columns of a DataTable. The preprocess type
    /// decides how rows with null cells are treated.
    /// </summary>
    public class PriceDescriptiveAnalysis
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="src">Source DataTable</param>
        /// <param name="sourceColumnNames">Selected column names from source DataTable</param>
        /// <param name="dataProcessType">Preprocess of selected data</param>
        public PriceDescriptiveAnalysis(DataTable src, string[] sourceColumnNames, GlobalDefinitions.CorrelationDataPrepocessType dataProcessType)
        {
            m_srcDataTable = src;
            m_sourceColumnNames = sourceColumnNames;
            m_dataProcessType = dataProcessType;
        }

        private DataTable m_srcDataTable;

        private string[] m_sourceColumnNames;

        private double[,] m_correlationMatrix;

        private GlobalDefinitions.CorrelationDataPrepocessType m_dataProcessType = GlobalDefinitions.CorrelationDataPrepocessType.Undefined;

        /// <summary>
        /// Null until Compute assigns it, and still null after an early return or the Undefined
        /// type.
        /// </summary>
        public double[,] CorrelationMatrix
        {
            get
            {
                return m_correlationMatrix;
            }
        }

        /// <summary>
        /// Returns without computing when the table or names are null or no column is selected.
        /// Undefined matches no case, so the matrix is left as it was.
        /// </summary>
        public void Compute()
        {
            // Check parameters
            if ((m_srcDataTable == null) || (m_sourceColumnNames == null)) return;

            int colCount = m_sourceColumnNames.Count<string>();

            if (colCount < 1) return;

            switch (m_dataProcessType)
            {
                case GlobalDefinitions.CorrelationDataPrepocessType.None:
                    ComputeWithNoneProcessType();
                    break;

                case GlobalDefinitions.CorrelationDataPrepocessType.Pair:
                    ComputeWithPairProcessType();
                    break;

                case GlobalDefinitions.CorrelationDataPrepocessType.Matrix:
                    ComputeWithMatrixProcessType();
                    break;

            }
        }

        /// <summary>
        /// Correlation analysis is computed with all data
        /// </summary>
        private void ComputeWithNoneProcessType()
        {
            // ToMatrix converts every column of the table and replaces m_sourceColumnNames with
            // the table's own names.
            double[,] doubles = m_srcDataTable.ToMatrix(out m_sourceColumnNames);

            DescriptiveAnalysis descripterAnalysis = new DescriptiveAnalysis(m_sourceColumnNames);
            descripterAnalysis.Learn(doubles.ToJagged());

            m_correlationMatrix = descripterAnalysis.CorrelationMatrix;
        }

        /// <summary>
        /// Correlation analysis is computed with paired-wise data; i.e. for a pair of data series, the rows where data are not null are remained for correlation analysis
        /// </summary>
        private void ComputeWithPairProcessType()
        {
            // Each pair of columns is correlated over the rows where both cells are non-null, so
            // two entries can rest on different row counts.
            int colCount = m_sourceColumnNames.Count<string>();

            m_correlationMatrix = new double[colCount, colCount];

            // Only pairs with i < j are visited, and both [i,j] and [j,i] are written. For 3
            // columns the pairs are (0,1), (0,2), (1,2): [0,0] comes from (0,1), [1,1] from (1,2)
            // and [2,2] from the last pair. With one column no pair runs and [0,0] stays 0.
            for (int i = 0; i < colCount - 1; i++)
            {
                bool diag = true;

                for (int j = i + 1; j < colCount; j++)
                {
                    // Filter: the cell in both columns should not be null
                    string expression = "[" + GlobalDefinitions.EscapeSpecialCharacters(m_sourceColumnNames[i])
                        + "] is not null AND [" + GlobalDefinitions.EscapeSpecialCharacters(m_sourceColumnNames[j]) + "] is not null";

                    string[] columnNames = new string[] { m_sourceColumnNames[i], m_sourceColumnNames[j] };

                    // Projects to the two columns only, so indices 0 and 1 of the result refer to
                    // columns i and j.
                    DataTable dt = m_srcDataTable.DefaultView.ToTable(false, columnNames);

                    DataRow[] drs = dt.Select(expression);

                    // CopyToDataTable throws on an empty row set, so when no row passes the
                    // filter, the pair is skipped and its entries keep the 0 the matrix starts with.
                    if ((drs != null) && (drs.Count() > 0))
                    {
                        dt = drs.CopyToDataTable();
                    }
                    else
                    {
                        continue;
                    }

                    string[] selectedColumnNames;

                    double[,] doubles = dt.ToMatrix(out selectedColumnNames);

                    DescriptiveAnalysis descripterAnalysis = new DescriptiveAnalysis(selectedColumnNames);
                    descripterAnalysis.Learn(doubles.ToJagged());

                    if (diag)
                    {
                        m_correlationMatrix[i, i] = descripterAnalysis.CorrelationMatrix[0, 0];

                        diag = false;
                    }

                    m_correlationMatrix[i, j] = descripterAnalysis.CorrelationMatrix[0, 1];
                    m_correlationMatrix[j, i] = descripterAnalysis.CorrelationMatrix[1, 0];

                    // Last pair: i=N-2, j=N-1
                    if ((i == colCount - 2) && (j == (colCount - 1)))
                    {
                        m_correlationMatrix[colCount - 1, colCount - 1] = descripterAnalysis.CorrelationMatrix[1, 1];
                    }
                }
            }
        }

        /// <summary>
        /// Correlation analysis is computed with filtered data, i.e. the rows where data are not null in all series are remained for correlation analysis
        /// </summary>
        private void ComputeWithMatrixProcessType()
        {
            // Filter: the cells in all columns should not be null
            string expression = "";

            List<string> filters = new List<string>();

            int colCount = m_sourceColumnNames.Count<string>();

            for (int i = 0; i < colCount; i++)
            {
                filters.Add("[" + m_sourceColumnNames[i] + "] is not null");
            }

            if ((filters.Count > 0)) expression = string.Join(" AND ", filters.ToArray());

            if (expression.Length > 0)
            {
                // Keeps only the rows with no null in any selected column.
                DataRow[] drs = m_srcDataTable.DefaultView.ToTable(false, m_sourceColumnNames).Select(expression);

                if (drs != null)
                {
                    double[,] doubles = drs.CopyToDataTable().ToMatrix(out m_sourceColumnNames);

                    DescriptiveAnalysis descriptiveAnalysis = new DescriptiveAnalysis(m_sourceColumnNames);
                    descriptiveAnalysis.Learn(doubles.ToJagged());

                    m_correlationMatrix = descriptiveAnalysis.CorrelationMatrix;
                }
            }
        }
    }
}
