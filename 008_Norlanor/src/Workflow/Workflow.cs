using System;
using System.Collections.Generic;
using Norlanor.Util;

namespace Norlanor.Workflow
{
    /// <summary>
    /// Runs a workflow template: builds each step through JobFactory, applies the step's settings,
    /// passes variables in before Start and out on JobDone, and follows the state the step ends in
    /// to the next step. A state the step does not list but the common workflow does runs the
    /// common workflow (with the state in its variable "CommonState"); the interrupted step then
    /// follows the state the common workflow ended in, or runs again. An ExternalWF step runs a
    /// sub-workflow. A state with no next step ends the workflow in that state.
    /// </summary>
    public class Workflow
    {
        private const string LOGGER_NAME = "Norlanor.Workflow.Workflow";
        public const string COMMON_STATE_VARIABLE = "CommonState";

        public event WorkflowDoneHandler WorkflowDone;

        private readonly WorkflowTemplate _template;
        private readonly bool _isCommon;
        private readonly Dictionary<string, object> _variables;

        private StepTemplateBase _currentStep;
        private IJob _currentJob;
        private Workflow _currentSubWorkflow;
        private bool _starting;
        private string _stateDuringStart;
        private string _state;

        public Workflow(WorkflowTemplate template)
            : this(template, false)
        {
        }

        private Workflow(WorkflowTemplate template, bool isCommon)
        {
            if (template == null)
                throw new ArgumentNullException("template", "Workflow template not found.");

            _template = template;
            _isCommon = isCommon;
            _variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            foreach (WFVariableTemplate variable in template.WFVariableTemplateList.WFVariableTemplates)
                _variables[variable.Name] = variable.InitialValue;
        }

        /// <summary>
        /// The state the workflow ended in; null while it runs.
        /// </summary>
        public string State
        {
            get { return _state; }
        }

        public void Start()
        {
            Run(FindStep(_template.StartStepID));
        }

        private StepTemplateBase FindStep(string stepID)
        {
            StepTemplateBase step = _template.StepTemplateList.StepTemplates.Find(s => s.ID == stepID);
            if (step == null)
                throw new ArgumentException(string.Format("Workflow has no step with ID[{0}].", stepID));
            return step;
        }

        /// <summary>
        /// Runs steps from the given one for as long as they end inside their Start; returns when a
        /// step goes on by itself (a screen) or the workflow ends.
        /// </summary>
        private void Run(StepTemplateBase step)
        {
            while (step != null)
            {
                _currentStep = step;
                _stateDuringStart = null;
                _starting = true;
                try
                {
                    Begin(step);
                }
                finally
                {
                    _starting = false;
                }

                if (_stateDuringStart == null)
                    return;
                step = Route(step, _stateDuringStart);
            }
        }

        private void Begin(StepTemplateBase step)
        {
            LogManager.LogFormat(LogLevel.DEBUG, LOGGER_NAME, "Step[{0}] {1} starting.", step.ID, step.Name);

            ExternalWorkflowTemplate external = step as ExternalWorkflowTemplate;
            if (external != null)
            {
                Workflow sub = new Workflow(NorlanorCore.Instance.WorkflowManager.GetWorkflowTemplate(external.Path));
                foreach (VariableTemplate variable in step.VariableTemplateList.VariableTemplates)
                    if (variable.Direction != VariableDirection.Out && _variables.ContainsKey(variable.WFVariable))
                        sub._variables[variable.Name] = _variables[variable.WFVariable];
                _currentSubWorkflow = sub;
                sub.WorkflowDone += SubWorkflow_WorkflowDone;
                sub.Start();
                return;
            }

            IJob job = JobFactory.CreateJobFromTemplate((JobTemplate)step, this);
            job.StepID = step.ID;
            job.StepName = step.Name;
            foreach (SettingTemplate setting in step.SettingTemplateList.SettingTemplates)
                PropertyUtil.SetPropertyValue(job, setting.Name, setting.SettingValue);
            foreach (VariableTemplate variable in step.VariableTemplateList.VariableTemplates)
                if (variable.Direction != VariableDirection.Out && _variables.ContainsKey(variable.WFVariable))
                    PropertyUtil.SetPropertyValue(job, variable.Name, _variables[variable.WFVariable]);

            _currentJob = job;
            job.JobDone += Job_JobDone;
            job.Start();
        }

        private void Job_JobDone(IStep step)
        {
            if (!object.ReferenceEquals(step, _currentJob))
                return;
            _currentJob.JobDone -= Job_JobDone;
            _currentJob = null;

            foreach (VariableTemplate variable in _currentStep.VariableTemplateList.VariableTemplates)
                if (variable.Direction != VariableDirection.In)
                    _variables[variable.WFVariable] = PropertyUtil.GetPropertyValue(step, variable.Name);
            string state = step.State;
            step.PostStepCleanUp();
            StepFinished(state);
        }

        private void SubWorkflow_WorkflowDone(Workflow workflow)
        {
            if (!object.ReferenceEquals(workflow, _currentSubWorkflow))
                return;
            workflow.WorkflowDone -= SubWorkflow_WorkflowDone;
            _currentSubWorkflow = null;

            foreach (VariableTemplate variable in _currentStep.VariableTemplateList.VariableTemplates)
                if (variable.Direction != VariableDirection.In && workflow._variables.ContainsKey(variable.Name))
                    _variables[variable.WFVariable] = workflow._variables[variable.Name];
            StepFinished(workflow.State);
        }

        private void StepFinished(string state)
        {
            LogManager.LogFormat(LogLevel.DEBUG, LOGGER_NAME, "Step[{0}] {1} done: {2}.", _currentStep.ID, _currentStep.Name, state);
            if (_starting)
                _stateDuringStart = state ?? string.Empty;
            else
                Run(Route(_currentStep, state));
        }

        /// <summary>
        /// The step that follows a state, or null when the workflow ends or waits for the common
        /// workflow.
        /// </summary>
        private StepTemplateBase Route(StepTemplateBase step, string state)
        {
            StateTemplate next = FindState(step, state);
            if (next != null)
            {
                if (!string.IsNullOrEmpty(next.NextStepID))
                    return FindStep(next.NextStepID);
            }
            else if (!_isCommon && state != null && NorlanorCore.Instance.WorkflowManager.HasCommonWorkflowState(state))
            {
                RunCommonWorkflow(step, state);
                return null;
            }

            End(state);
            return null;
        }

        private static StateTemplate FindState(StepTemplateBase step, string state)
        {
            return step.StateTemplateList.StateTemplates.Find(s => string.Equals(s.Name, state, StringComparison.OrdinalIgnoreCase));
        }

        private void RunCommonWorkflow(StepTemplateBase interruptedStep, string state)
        {
            Workflow common = new Workflow(NorlanorCore.Instance.WorkflowManager.CommonWorkflowTemplate, true);
            common._variables[COMMON_STATE_VARIABLE] = state;
            common.WorkflowDone += delegate(Workflow done)
            {
                _currentStep = interruptedStep;
                Run(FindState(interruptedStep, done.State) != null ? Route(interruptedStep, done.State) : interruptedStep);
            };
            common.Start();
        }

        private void End(string state)
        {
            _state = state ?? string.Empty;
            LogManager.LogFormat(LogLevel.DEBUG, LOGGER_NAME, "Workflow ended: {0}.", _state);
            if (WorkflowDone != null)
                WorkflowDone(this);
        }
    }
}
