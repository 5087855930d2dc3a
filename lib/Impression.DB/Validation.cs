/*
 * Runs a database check as a sequence of named stages and reports progress through events. A
 * subclass supplies the stages as description/action pairs. Validate runs them in order: it raises
 * a begin event, runs the action, then raises a complete event that carries either success or the
 * exception. It stops at the first failure, stores the result in DatabaseValid and raises a final
 * event. Validate always passes false for Cancelled.
 */
using System;
using System.Collections.Generic;

namespace Impression.DB
{
    public class ValidationStageBeginEventArgs : EventArgs
    {
        public string Description { get; private set; }

        public ValidationStageBeginEventArgs(string description) { Description = description; }
    }

    public class ValidationStageCompleteEventArgs : EventArgs
    {
        public string Description { get; private set; }
        public bool Success { get; private set; }
        public bool Cancelled { get; private set; }
        /// <summary>
        /// Null when the stage succeeded; otherwise the exception thrown by the stage's action.
        /// </summary>
        public Exception Exception { get; private set; }

        public ValidationStageCompleteEventArgs(string description, bool success, bool cancelled, Exception exception)
        {
            Description = description;
            Success = success;
            Cancelled = cancelled;
            Exception = exception;
        }
    }

    public class ValidationCompleteEventArgs : EventArgs
    {
        public bool Success { get; private set; }
        public bool Cancelled { get; private set; }

        public ValidationCompleteEventArgs(bool success, bool cancelled)
        {
            Success = success;
            Cancelled = cancelled;
        }
    }

    public delegate void ValidationStageBeginEventHandler(object sender, ValidationStageBeginEventArgs e);
    public delegate void ValidationStageCompleteEventHandler(object sender, ValidationStageCompleteEventArgs e);
    public delegate void ValidationCompleteEventHandler(object sender, ValidationCompleteEventArgs e);

    /// <summary>A database that is checked in stages before use, telling listeners of each stage.</summary>
    public abstract class ValidatedDatabase
    {
        public event ValidationStageBeginEventHandler ValidationStageBegin;
        public event ValidationStageCompleteEventHandler ValidationStageComplete;
        public event ValidationCompleteEventHandler ValidationComplete;

        /// <summary>True after the last validation passed.</summary>
        public bool DatabaseValid { get; protected set; }

        /// <summary>The stages of a validation, in order; createMissing lets a stage make what is missing.</summary>
        protected abstract IEnumerable<KeyValuePair<string, Action>> ValidationStages(bool createMissing);

        /// <summary>Runs the validation stages in order until one fails, raising the events; true when all pass.</summary>
        public bool Validate(bool createMissing)
        {
            bool ok = true;
            // The stages are requested once per call. After a break, any lazily produced stages
            // that follow are never created or run.
            foreach (var stage in ValidationStages(createMissing))
            {
                // This raise is outside the try, so an exception from a begin handler leaves
                // Validate and DatabaseValid keeps its old value.
                ValidationStageBegin?.Invoke(this, new ValidationStageBeginEventArgs(stage.Key));
                try
                {
                    stage.Value();
                    // Because this raise is inside the try, an exception from a handler here is
                    // caught below and the stage is then reported as failed.
                    ValidationStageComplete?.Invoke(this, new ValidationStageCompleteEventArgs(stage.Key, true, false, null));
                }
                catch (Exception ex)
                {
                    // All exceptions are caught and none is rethrown; listeners see the error only
                    // through these event args.
                    ValidationStageComplete?.Invoke(this, new ValidationStageCompleteEventArgs(stage.Key, false, false, ex));
                    ok = false;
                    break;
                }
            }
            // If there are no stages, ok stays true, so the database is marked valid.
            DatabaseValid = ok;
            ValidationComplete?.Invoke(this, new ValidationCompleteEventArgs(ok, false));
            return ok;
        }
    }
}
