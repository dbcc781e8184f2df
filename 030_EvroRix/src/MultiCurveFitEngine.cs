/*
 * Fits a multiple linear regression with Accord and turns the fit into a predicted value, an
 * equation string and parallel coefficient lists. Calculate must run first: it builds the model
 * from chosen columns of a DataTable and keeps it in MLRA, and the other methods read that model,
 * returning 0 or an empty string while none exists. UpdateEquation reads the model through
 * ApplicationSpace.Workspace.MultiCurveFitEngine, which FindingValidationEngine fills with
 * Calculate just before calling it.
 */
namespace EvroRix
{
    using ComponentFactory.Krypton.Toolkit;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using Accord.Statistics.Analysis;

    public class MultiCurveFitEngine
    {
        private MultipleLinearRegressionAnalysis _mlra;
        public MultipleLinearRegressionAnalysis MLRA 
        {
            set { _mlra = value; }
            get { return _mlra;  }
        }

        public MultiCurveFitEngine()
        {
            _mlra = null;
        }

        public void Calculate(DataTable dt, string dependentName, List<string> independentNames, bool intercept = true)
        {
            // Null or empty arguments throw here rather than returning, unlike the other methods,
            // which yield defaults.
            if (dt == null || string.IsNullOrEmpty(dependentName) || independentNames == null || independentNames.Count == 0)
            {
                throw new Exception("Invalid parameter for MultiCurve Fit");
            }
            // Each call replaces the earlier model before fitting.
            _mlra = new Accord.Statistics.Analysis.MultipleLinearRegressionAnalysis(intercept);
            DataTable output = dt.DefaultView.ToTable(false, dependentName);
            string[] sa = independentNames.ToArray();
            // Inputs are one array per row with the independent columns in the order of
            // independentNames; outputs are the dependent column's values in the same row order.
            double[][] inputs = Accord.Math.Matrix.ToJagged(dt.DefaultView.ToTable(false, sa));
            double[] outputs = Accord.Math.Matrix.ToArray(output.Columns[dependentName]);

            _mlra.Learn(inputs, outputs);
        }

        public double GetEquationValue(Dictionary<string, double> pair, DataTable independentVariableDataTable)
        {
            double result = 0;
            if (_mlra == null || independentVariableDataTable == null)
            {
                return result;
            }
            int rows = 0;
            // rows counts every coefficient, intercept included, so the coefficient at position k
            // takes its name from row k of the table and its value from pair; the intercept is
            // added as is.
            foreach (LinearRegressionCoefficient coef in _mlra.Coefficients)
            {
                if (coef.IsIntercept == true)
                {
                    result += coef.Value;
                }
                else
                {
                    // A name with no value in pair, or fewer table rows than the coefficient
                    // position, throws instead of skipping the term.
                    if (rows < independentVariableDataTable.Rows.Count)
                    { 
                        string name = independentVariableDataTable.Rows[rows]["Name"].ToString();
                        if (pair.ContainsKey(name))
                        {
                            double curValue = pair[name];
                            result += curValue * coef.Value;
                        }
                        else
                        {
                            throw new Exception("value not found");
                        }
                    }
                    else
                    {
                        throw new Exception("Index error");
                    }
                }
                rows++;
            }
            return result;
        }

        public string GetEquationString(string dependentVariable, List<string> selectedIndependentVariables)
        {
            string result = "";
            if (_mlra == null)
            {
                return result;
            }
            // There must be more coefficients than names; with an intercept, two independents give
            // three coefficients.
            if (_mlra.Coefficients.Count <= selectedIndependentVariables.Count)
            {
                throw new Exception("Invalid coefficient number!");
            }
            int rows = 0;
            result = result + dependentVariable + " = ";
            bool firstItem = true;
            // Each coefficient adds its signed term, and every non-intercept coefficient is
            // followed by " * [name]" with the name at the same position in
            // selectedIndependentVariables.
            foreach (LinearRegressionCoefficient coef in _mlra.Coefficients)
            {
                result = result + GetVauleStringInEquation(coef.Value, firstItem);
                if (coef.IsIntercept != true)
                {
                    result = result + " * [" + selectedIndependentVariables[rows] + "]";
                }
                firstItem = false;
                rows++;
            }
            return result;
        }

        public void UpdateEquation(FindingContent findingContent, string dependentVariable, List<string> indpendentVariables)
        {
            // Clears the equation before filling it; the intercept gets an empty name in
            // IndependentList, so IndependentList and Coefficients stay the same length and in
            // coefficient order.
            findingContent.Equation.Clear();
            findingContent.Equation.Dependent = dependentVariable;
            findingContent.Equation.Type = Trendline.TrendLineType.Manual.ToString();
            for (int i = 0; i < ApplicationSpace.Workspace.MultiCurveFitEngine.MLRA.Coefficients.Count; i++)
            {
                LinearRegressionCoefficient lrc = ApplicationSpace.Workspace.MultiCurveFitEngine.MLRA.Coefficients[i];
                if (lrc.IsIntercept == true)
                {
                    findingContent.Equation.IndependentList.Add("");
                }
                else
                {
                    findingContent.Equation.IndependentList.Add(indpendentVariables[i]);
                }
                findingContent.Equation.Coefficients.Add(lrc.Value);
            }
            // Form is the same text GetEquationString builds, so this throws under the same
            // coefficient-count rule.
            findingContent.Equation.Form = GetEquationString(dependentVariable, indpendentVariables);
        }

        private string GetVauleStringInEquation(double value, bool first)
        {
            string result = "";
            // The sign is written as text and the magnitude formatted on its own: a first term
            // gets a bare "-" when negative, later terms " + " or " - " with spaces, and zero
            // counts as positive; FormattedStyle with the Decimal option decides the digits.
            double absolute = Math.Abs(value);
            var valueString = absolute.ToString(GlobalDefinitions.FormattedStyle(absolute, ApplicationSpace.ApplicationOptions.Decimal));
            if (value >= 0)
            {
                if (first == true)
                {
                    result = valueString;
                }
                else
                {
                    result = " + " + valueString;
                }
            }
            else
            {
                if (first == true)
                {
                    result = "-" + valueString;
                }
                else
                {
                    result = " - " + valueString;
                }
            }
            return result;
        }
    }
}
