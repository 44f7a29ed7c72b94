namespace Norlanor.Workflow.Jobs
{
    /// <summary>
    /// A workflow step without a screen: Start does the work and ends it with SetState.
    /// </summary>
    public abstract class HeadlessJob : IJob
    {
        private string _state;
        private string _stepName;
        private string _stepID;

        public event StepDoneHandler JobDone;

        public string State
        {
            get { return _state; }
            set { _state = value; }
        }

        public string StepName
        {
            get { return _stepName; }
            set { _stepName = value; }
        }

        public string StepID
        {
            get { return _stepID; }
            set { _stepID = value; }
        }

        public abstract void Start();

        public virtual void PostStepCleanUp()
        {
        }

        /// <summary>
        /// Sets the state the job ends in and tells the workflow it is done.
        /// </summary>
        protected void SetState(string state)
        {
            _state = state;
            if (JobDone != null)
                JobDone(this);
        }
    }
}
