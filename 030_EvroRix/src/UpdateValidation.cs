/*
 * Collects validation errors. Each error stores a message that its constructor builds by putting
 * fixed text for the error type in front of the given text. AddError drops an error whose type and
 * full message are already present. IsValid is true only when the list is empty, and
 * GetErrorMessages joins the messages. Copy appends copies of another instance's errors.
 */
using System.Collections.Generic;
using System.Linq;

namespace EvroRix
{
    /// <summary>
    /// Used to store the list of validation errors.
    /// </summary>
    public class UpdateValidation
    {
        /// <summary>
        /// Gets or sets the validation errors.
        /// </summary>
        /// <value>The validation errors.</value>
        public List<ValidationError> ValidationErrors
        {
            // The getter returns the live list, so errors added through it skip the duplicate
            // check in AddError.
            get => _validateErrors;
            // Replaces the whole list, so later adds, clears and copies work on the new list.
            set => _validateErrors = value;
        }

        private List<ValidationError> _validateErrors = new List<ValidationError>();


        /// <summary>
        /// Gets the error messages.
        /// </summary>
        /// <returns></returns>
        public string GetErrorMessages()
        {
            // Messages are separated by Environment.NewLine with none at the end. Errors "A" and
            // "B" give "A", newline, "B", and an empty list gives an empty string.
            string errorMsg = string.Empty;

            foreach (var v in _validateErrors)
            {
                if (errorMsg.Length > 0)
                    errorMsg += System.Environment.NewLine;

                errorMsg += v.Message;
            }

            return errorMsg;
        }


        /// <summary>
        ///constructor
        /// </summary>
        public UpdateValidation()
        {
            Clear();
        }

        /// <summary>
        /// check if valid
        /// </summary>
        /// <returns></returns>
        public bool IsValid()
        {
            if (_validateErrors.Count == 0)
                return true;

            return false;
        }

        /// <summary>
        /// copy
        /// </summary>
        /// <param name="updateValidation"></param>
        public void Copy(UpdateValidation updateValidation)
        {
            if (updateValidation == null)
            {
                Clear();
                return;
            }

            foreach (var v in updateValidation.ValidationErrors)
            {
                _validateErrors.Add(v.Copy());
            }
        }

        /// <summary>
        ///clear
        /// </summary>
        public void Clear()
        {
            _validateErrors.Clear();
        }

        /// <summary>
        /// add
        /// </summary>
        /// <param name="error"></param>
        /// <param name="message"></param>
        public void AddError(GlobalDefinitions.UpdateValidationErrorEnum error, string message)
        {
            // The error is built first so that the comparison uses the full message with its type
            // text in front.
            ValidationError v = new ValidationError(error, message);

            //avoid copying same error: stored messages are full texts, so compare with the full text
            if (_validateErrors.AsEnumerable().FirstOrDefault(x => x.Error == error && x.Message == v.Message) != null)
                return;

            _validateErrors.Add(v);
        }
    }


    /// <summary>
    /// used to store information about validation error messages
    /// </summary>
    public class ValidationError
    {
        /// <summary>
        /// Class constructor
        /// </summary>
        /// <param name="error"></param>
        /// <param name="message"></param>
        public ValidationError(GlobalDefinitions.UpdateValidationErrorEnum error, string message)
        {
            // _error must be set first, because ConstructErrorMessage chooses its text from it.
            _error = error;
            _message = ConstructErrorMessage(message);
        }


        private GlobalDefinitions.UpdateValidationErrorEnum _error;

        /// <summary>
        /// Gets the error.
        /// </summary>
        /// <value>The error.</value>
        public GlobalDefinitions.UpdateValidationErrorEnum Error => _error;

        private string _message;

        /// <summary>
        /// Gets the message.
        /// </summary>
        /// <value>The message.</value>
        public string Message => _message;

        /// <summary>
        /// copy
        /// </summary>
        /// <returns></returns>
        public ValidationError Copy()
        {
            // The constructor would add the type text a second time, for example "Invalid data
            // type: Invalid data type: x". Reassigning _message restores the stored text exactly.
            ValidationError v = new ValidationError(_error, _message);
            v._message = _message;
            return v;
        }

        /// <summary>
        /// Constructs the error message.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <returns></returns>
        private string ConstructErrorMessage(string message)
        {
            string retMessage = string.Empty;
            // None and any value without a case give an empty message. NoFullNonSameNumericColumns
            // uses fixed text and ignores the given message. For InvalidDataType with "Price", the
            // result is "Invalid data type: Price".
            switch (_error)
            {
                case GlobalDefinitions.UpdateValidationErrorEnum.None:
                    retMessage = string.Empty;
                    break;
                case GlobalDefinitions.UpdateValidationErrorEnum.InvalidDataType:
                    retMessage = "Invalid data type: " + message;
                    break;
                case GlobalDefinitions.UpdateValidationErrorEnum.MissingValue:
                    retMessage = "Missing value in new data: " + message;
                    break;
                case GlobalDefinitions.UpdateValidationErrorEnum.MissingSelectedColumn:
                    retMessage = "The original finding was based on a column that is missing in the new data: " + message;
                    break;
                case GlobalDefinitions.UpdateValidationErrorEnum.MissingColumnInFilterCondition:
                    retMessage = "One of the filter conditions was based on the column that is missing in the new data: " + message;
                    break;
                case GlobalDefinitions.UpdateValidationErrorEnum.MissingDependentVariable:
                    retMessage = "The equation was using a column as dependent variable that is missing in the new data: " + message;
                    break;
                case GlobalDefinitions.UpdateValidationErrorEnum.MissingIndependentVariables:
                    retMessage = "The equation was using a column as independent variable that is missing in the new data: " + message;
                    break;
                case GlobalDefinitions.UpdateValidationErrorEnum.NotAllFullNonSameNumericColumn:
                    retMessage = "This column is not a column with full numeric values: " + message;
                    break;
                case GlobalDefinitions.UpdateValidationErrorEnum.NoFullNonSameNumericColumns:
                    retMessage = "No full numeric columns exists with the filter conditions on the new data.";
                    break;
                case GlobalDefinitions.UpdateValidationErrorEnum.NotEnoughRows:
                    retMessage = "The filter condition on new data doesn't generate enough rows of data for the original finding: " + message;
                    break;
                case GlobalDefinitions.UpdateValidationErrorEnum.NotEnoughRowsForMultiCurve:
                    retMessage = "The number of rows needs to be 2 greater than the number of independent variables being used for analysis: " + message;
                    break;
                default:
                    retMessage = string.Empty;
                    break;
            }

            return retMessage;
        }
    }
}
